' Creates, loads, updates and applies sub-count records that belong to a main inventory count,
' along with their article lines and lot rows. The methods share two registers and one DataSet.
' _Cols holds the header key and data, _ColsDetalle holds one article line, and the inherited
' _Data carries rows between steps in tables named by the code. A typical path runs like this:
' GuardarPorConteo copies a main count into Encabezado and Detalle tables and calls Insert; Cargar
' or ListKey reload header, lines and lots; Scaneo or Scaneo_SubConteo fill _ColsDetalle;
' Modify_Detail, Modify_Detail_Mas_Uno or ModificaDetalle_Web write quantities; Aplicar saves a
' Detalle table and marks the header AP. Most methods report failure by returning False, with the
' text in _MsgError and a log entry through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
''' <summary>
''' Table manager for INV_SubConteo_Encabezado and INV_SubConteo_Detalle, built on TManagerTable's
''' _Data, _Transaccion, _Eof and _MsgError. Its queries also read the main count tables
''' INV_Conteo_Encabezado and INV_Conteo_Detalle and join Articulo_Info, Articulo_Imagenes and
''' Articulo_x_Bodega. Lot rows are kept in Inv_SubConteo_Detalle_Lote.
''' </summary>
Public Class TConteoProductoDistribucion
    Inherits TManagerTable

    ''' <summary>
    ''' Header register. Its Emp_id, Suc_id, Bodega_id, Tipo, Conteo_id and SubConteo_id form the
    ''' key that Modify, ListKey, Determinar_Detalle, GetNext_Identity and the lot query filter on.
    ''' Record_Load, Cargar, Aplicar and Insertar_Encabezado overwrite parts of it, so its contents
    ''' change as a side effect of those calls.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegSubConteoEncabezado
    ''' <summary>
    ''' Line register for one article. Its key fields plus Articulo_id address one
    ''' INV_SubConteo_Detalle row in the detail updates and in the lot delete and insert methods.
    ''' Record_Load_Detalle refills it after a scan.
    ''' </summary>
    Private _ColsDetalle As New WELVAVEX.AccesoTablas.TRegSubConteoDetalle
#Region "Contructores y destructores"
    ''' <summary>
    ''' The connection goes to the base constructor; every query in this class reaches the database
    ''' through the inherited _Transaccion and its Conexion.
    ''' </summary>
    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub
#End Region

#Region "Declaracion de propiedades"
    ''' <summary>
    ''' Callers set the header key through this property before calling ListKey, Cargar, Modify,
    ''' SubConteo_X_Usuario or GuardarPorConteo, and read the loaded header from it afterwards.
    ''' </summary>
    Public Property Col As TRegSubConteoEncabezado
        Get
            Return Me._Cols
        End Get
        Set(value As TRegSubConteoEncabezado)
            Me._Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Line register as set by callers before a scan or a single-article update; the setter swaps
    ''' in a different register object, which later calls then use.
    ''' </summary>
    Public Property ColDetalle As TRegSubConteoDetalle
        Get
            Return Me._ColsDetalle
        End Get
        Set(value As TRegSubConteoDetalle)
            Me._ColsDetalle = value
        End Set
    End Property
#End Region
#Region "Implementacion de Metodos de la MustInherit Class"
    ''' <summary>
    ''' Writes a new sub-count from the Encabezado and Detalle tables that GuardarPorConteo places
    ''' in _Data. The header goes first because Insertar_Encabezado assigns SubConteo_id and fills
    ''' _Cols, and every detail row then copies that key. A False result from either helper is
    ''' turned into an exception, so one catch logs it and rolls back both the header and any detail
    ''' rows already inserted.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Insertar_Encabezado() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Insertar_Detalle() Then
                Throw New Exception(Me._MsgError)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites date, state and apply date of one header from Col, matched on all six key columns;
    ''' the user and the key stay as they are. It returns True whenever Execute succeeds and does
    ''' not look at the affected row count, unlike Modify_Detail_Mas_Uno.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)
            Upd.Table = "INV_SubConteo_Encabezado"
            Upd.setValue("SubConteo_Fecha", New TValue(Col.Fecha))
            Upd.setValue("SubConteo_Estado", New TValue(Col.Estado))
            Upd.setValue("SubConteo_Fecha_Aplica", New TValue(Col.Fecha_Aplica))
            Upd.Where(New TField("Emp_id"), OperadoresFiltros.igual, New TValue(Col.Emp_id))
            Upd.Where(New TField("Suc_id"), OperadoresFiltros.igual, New TValue(Col.Suc_id))
            Upd.Where(New TField("Bodega_id"), OperadoresFiltros.igual, New TValue(Col.Bodega_id))
            Upd.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Col.Tipo))
            Upd.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(Col.Conteo_id))
            Upd.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(Col.SubConteo_id))
            If Upd.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Modify")
                Me._MsgError = Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean

    End Function
    ''' <summary>
    ''' Loads one sub-count by its full key from Col. Record_Load copies the header row into _Cols,
    ''' then Determinar_Detalle appends the lines and lots and its result becomes the return value.
    ''' When no header matches, _Eof is set and _Cols is reinitialized, which also wipes the key the
    ''' caller had set.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Suc_id"))
            Qry.Selected(New TField("A", "Bodega_id"))
            Qry.Selected(New TField("A", "Conteo_Tipo"))
            Qry.Selected(New TField("A", "Conteo_id"))
            Qry.Selected(New TField("A", "SubConteo_id"))
            Qry.Selected(New TField("A", "SubConteo_Usuario"))
            Qry.Selected(New TField("A", "SubConteo_Fecha"))
            Qry.Selected(New TField("A", "SubConteo_Estado"))
            Qry.Selected(New TField("A", "SubConteo_Fecha_Aplica"))
            Qry.From(New TFrom("INV_SubConteo_Encabezado", "A", True))
            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Col.Emp_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Col.Suc_id))
            Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Col.Bodega_id))
            Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Col.Tipo))
            Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Col.Conteo_id))
            Qry.Where(New TField("A", "SubConteo_id"), OperadoresFiltros.igual, New TValue(Col.SubConteo_id))
            If Qry.Open Then
                If Qry.Rowcount > 0 Then
                    Me._Eof = False
                    ' Record_Load reads _Data.Tables(0), so Clear runs before the header table is
                    ' added; the header table keeps whatever name the query gives it, while Cargar
                    ' and Cargar_Conteo rename theirs.
                    Me.Clear()
                    Me._Data.Tables.Add(Qry.Data)
                    Call Record_Load()
                    Return Determinar_Detalle()
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function
#End Region
#Region "Metodos Propios del Col"
    ''' <summary>
    ''' Finds the sub-count a user holds in a main count, filtering on Col's first five key fields
    ''' plus Col.Usuario instead of SubConteo_id. If a match exists, Col takes SubConteo_id and
    ''' Estado from it and Determinar_Detalle adds the lines. Estado must be set first because
    ''' Determinar_Detalle copies it into every line. If none exists, Cargar_Conteo loads the main
    ''' count instead. Callers can tell the outcomes apart by table name: SubConteo_Encabezado and
    ''' SubConteo_Detalle, versus Conteo_Encabezado and Conteo_Detalle.
    ''' </summary>
    Public Function Cargar() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Suc_id"))
            Qry.Selected(New TField("A", "Bodega_id"))
            Qry.Selected(New TField("A", "Conteo_Tipo"))
            Qry.Selected(New TField("A", "Conteo_id"))
            Qry.Selected(New TField("A", "SubConteo_id"))
            Qry.Selected(New TField("A", "SubConteo_Usuario"))
            Qry.Selected(New TField("A", "SubConteo_Fecha"))
            Qry.Selected(New TField("A", "SubConteo_Estado"))
            Qry.Selected(New TField("A", "SubConteo_Fecha_Aplica"))
            Qry.From(New TFrom("INV_SubConteo_Encabezado", "A", True))
            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Col.Emp_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Col.Suc_id))
            Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Col.Bodega_id))
            Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Col.Tipo))
            Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Col.Conteo_id))
            Qry.Where(New TField("A", "SubConteo_Usuario"), OperadoresFiltros.igual, New TValue(Col.Usuario))
            If Qry.Open Then
                If Qry.Rowcount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Qry.Data.TableName = "SubConteo_Encabezado"
                    Me._Data.Tables.Add(Qry.Data)
                    ' With several matching headers only the first row is used, and no ordering is
                    ' requested; for example, a first row with SubConteo_id 3 sets
                    ' Col.SubConteo_id to 3.
                    Col.SubConteo_id = Qry.Data.Rows(0).Item("SubConteo_id")
                    Col.Estado = Qry.Data.Rows(0).Item("SubConteo_Estado")
                    Return Determinar_Detalle()
                Else
                    ' No sub-count for this user: Cargar_Conteo runs with the same Col key and,
                    ' when the main count exists, replaces _Data with its header and lines.
                    Return Cargar_Conteo()
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Cargar")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the Conteo column of every row in _Data's Detalle table into Detalle_Conteo of the
    ''' matching sub-count line. Each row supplies its own Emp_Id, Suc_id, Bodega_id, Tipo,
    ''' Conteo_id, SubConteo_id and Articulo_id. Rows are handled in table order and the first
    ''' failed update ends the loop with False. No transaction is opened here, so undoing earlier
    ''' updates is up to the caller. An empty Detalle table writes nothing and returns True.
    ''' </summary>
    Public Function Guardar_Cambios_Detalle() As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)

            For Each dr As DataRow In Me._Data.Tables("Detalle").Rows
                Upd.Table = "Inv_SubConteo_Detalle"
                Upd.setValue("Detalle_Conteo", New TValue(dr("Conteo")))
                Upd.Where(New TField("Emp_id"), OperadoresFiltros.igual, New TValue(dr("Emp_Id")))
                Upd.Where(New TField("Suc_id"), OperadoresFiltros.igual, New TValue(dr("Suc_id")))
                Upd.Where(New TField("Bodega_id"), OperadoresFiltros.igual, New TValue(dr("Bodega_id")))
                Upd.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(dr("Tipo")))
                Upd.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(dr("Conteo_id")))
                Upd.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(dr("SubConteo_id")))
                Upd.Where(New TField("Articulo_id"), OperadoresFiltros.igual, New TValue(dr("Articulo_id")))
                If Upd.Execute Then
                    ' One TUpdate serves every row; Clear after each success resets it before the
                    ' next row adds its own value and filters.
                    Upd.Clear()
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Guardar_Cambios_Detalle")
                    Me._MsgError = Upd.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Guardar_Cambios_Detalle")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one scanned article in the main count's lines in INV_Conteo_Detalle, not in the
    ''' sub-count, and only lines in state GU qualify. On a match, _Data holds the result and
    ''' _ColsDetalle is loaded from its first row. Otherwise _Eof is set, _ColsDetalle is
    ''' reinitialized and _MsgError reads "No hay datos".
    ''' </summary>
    Public Function Scaneo() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Dim Art As New WELVAVEX.Catalogos.TArticulo(Me._Transaccion.Conexion)

            ' The scanned code is replaced by what TArticulo.Determina_Equivalente returns, and
            ' every filter below uses that id. The call takes _Cols.Emp_id while the query filters
            ' on _ColsDetalle.Emp_id, so both registers need the company set before a scan.
            Me._ColsDetalle.Articulo_id = Art.Determina_Equivalente(Me._Cols.Emp_id, Me._ColsDetalle.Articulo_id)

            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Suc_id"))
            Qry.Selected(New TField("A", "Bodega_id"))
            Qry.Selected(New TField("A", "Conteo_id"))
            Qry.Selected(New TField("A", "Articulo_id"))
            Qry.Selected(New TField("B", "Articulo_Nombre"))
            Qry.Selected(New TField("A", "Detalle_Existencia_Inicio"))
            ' Aliased to Detalle_Conteo so Record_Load_Detalle, which Scaneo_SubConteo also uses,
            ' reads the quantity under one column name from either scan.
            Qry.Selected(New TField("A", "Detalle_Existencia_Conteo", "Detalle_Conteo"))
            Qry.Selected(New TField("A", "Detalle_Existencia_Final"))
            Qry.Selected(New TField("A", "Detalle_Estado"))
            Qry.Selected(New TField("A", "Mov_id"))
            Qry.Selected(New TField("B", "Articulo_Decimales"))


            ' Listing Articulo_Info and the detail table as two FROM sources, with the A = B
            ' equalities in the WHERE, makes them behave as an inner join, so an article missing
            ' from Articulo_Info yields no row.
            Qry.From(New TFrom("Articulo_Info", "B", True))
            Qry.From(New TFrom("INV_Conteo_Detalle", "A", True))

            Qry.Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Emp_id))
            Qry.Where(New TField("B", "Articulo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Articulo_id))
            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Suc_id))
            Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Bodega_id))
            Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Tipo))
            Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Conteo_id))
            Qry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.igual, New TField("B", "Articulo_id"))
            Qry.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.igual, New TValue("GU"))
            If Qry.Open Then
                If Qry.Rowcount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Qry.Data)
                    Call Record_Load_Detalle()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._ColsDetalle.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Scaneo")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Performs the same lookup as Scaneo but against INV_SubConteo_Detalle. It narrows the search
    ''' to _ColsDetalle.SubConteo_id and drops the GU state filter, so it returns the article's
    ''' current Detalle_Conteo within this sub-count. The article id is compared twice: once to the
    ''' equivalent-code value and once to Articulo_Info's id.
    ''' </summary>
    Public Function Scaneo_SubConteo() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Dim Art As New WELVAVEX.Catalogos.TArticulo(Me._Transaccion.Conexion)

            Me._ColsDetalle.Articulo_id = Art.Determina_Equivalente(Me._Cols.Emp_id, Me._ColsDetalle.Articulo_id)

            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Suc_id"))
            Qry.Selected(New TField("A", "Bodega_id"))
            Qry.Selected(New TField("A", "Conteo_id"))
            Qry.Selected(New TField("A", "Articulo_id"))
            Qry.Selected(New TField("B", "Articulo_Nombre"))
            Qry.Selected(New TField("A", "Detalle_Conteo"))
            Qry.Selected(New TField("B", "Articulo_Decimales"))

            Qry.From(New TFrom("Articulo_Info", "B", True))
            Qry.From(New TFrom("INV_SubConteo_Detalle", "A", True))

            Qry.Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Emp_id))
            Qry.Where(New TField("B", "Articulo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Articulo_id))
            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Suc_id))
            Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Bodega_id))
            Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Tipo))
            Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Conteo_id))
            Qry.Where(New TField("A", "SubConteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.SubConteo_id))
            Qry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Articulo_id))
            Qry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.igual, New TField("B", "Articulo_id"))
            If Qry.Open Then
                If Qry.Rowcount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Qry.Data)
                    Call Record_Load_Detalle()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._ColsDetalle.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Scaneo_SubConteo")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Applies a sub-count described by the Detalle table in _Data. The key comes from its first
    ''' row, so every row is expected to belong to one sub-count. The method refuses when the main
    ''' count is already AP, saves each row's quantity through Guardar_Cambios_Detalle, then sets
    ''' the header to AP with the current time as Fecha_Aplica. An empty Detalle table, or a False
    ''' from the save, reaches the end without a Return, so the function yields Boolean's default
    ''' False. A missing Detalle table raises an exception that the catch turns into False.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)
            If Me._Data.Tables("Detalle").Rows.Count > 0 Then
                Me._Cols.Emp_id = Me._Data.Tables("Detalle").Rows(0)("Emp_Id")
                Me._Cols.Suc_id = Me._Data.Tables("Detalle").Rows(0)("Suc_id")
                Me._Cols.Bodega_id = Me._Data.Tables("Detalle").Rows(0)("Bodega_id")
                Me._Cols.Tipo = Me._Data.Tables("Detalle").Rows(0)("Tipo")
                Me._Cols.Conteo_id = Me._Data.Tables("Detalle").Rows(0)("Conteo_id")
                Me._Cols.SubConteo_id = Me._Data.Tables("Detalle").Rows(0)("SubConteo_id")

                ' ConteoAplicado builds its filter from _Cols, which is why the key is copied from
                ' the row into _Cols first. The thrown message ends up in _MsgError through the
                ' catch.
                If ConteoAplicado() Then
                    Throw New System.Exception("El conteo distribución no puede aplicarse, debido a que el conteo principal ya fue aplicado.")
                End If

                If Guardar_Cambios_Detalle() Then
                    Upd.Clear()

                    Upd.Table = "INV_SubConteo_Encabezado"
                    Upd.setValue("SubConteo_Estado", New TValue("AP"))
                    Upd.setValue("SubConteo_Fecha_Aplica", New TValue(Now))
                    Upd.Where(New TField("Emp_id"), OperadoresFiltros.igual, New TValue(Col.Emp_id))
                    Upd.Where(New TField("Suc_id"), OperadoresFiltros.igual, New TValue(Col.Suc_id))
                    Upd.Where(New TField("Bodega_id"), OperadoresFiltros.igual, New TValue(Col.Bodega_id))
                    Upd.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Col.Tipo))
                    Upd.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(Col.Conteo_id))
                    Upd.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(Col.SubConteo_id))
                    ' The GU filter limits the change to a header that is saved but not yet
                    ' applied, so a header already in AP keeps its original Fecha_Aplica.
                    Upd.Where(New TField("SubConteo_Estado"), OperadoresFiltros.igual, New TValue("GU"))
                    If Not Upd.Execute Then
                        Throw New System.Exception(Upd.MSG_Error)
                    End If
                    Return True
                End If
            End If


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates a sub-count for Col.Usuario from a main count that is still in state GU. The header
    ''' query returns one row shaped like the input Insertar_Encabezado reads: key columns with
    ''' Conteo_Tipo as Tipo, Fecha set to Now, Estado GU, a fixed Fecha_Aplica literal and
    ''' Usuario_Id. The detail query lists every article of the main count with Conteo set to 0, so
    ''' the new sub-count starts with all lines at zero. Both tables are stored under the names
    ''' Insert expects, and Insert writes them in one transaction.
    ''' </summary>
    Public Function GuardarPorConteo() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Dim QryDet As New TQuery(Me._Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Suc_id"))
            Qry.Selected(New TField("A", "Bodega_id"))
            Qry.Selected(New TField("A", "Conteo_Tipo", "Tipo"))
            Qry.Selected(New TField("A", "Conteo_id"))
            Qry.Selected(New TValue(Now, "Fecha"))
            Qry.Selected(New TValue("GU", "Estado"))
            Qry.Selected(New TValue("19000101", "Fecha_Aplica"))
            Qry.Selected(New TValue(Me._Cols.Usuario, "Usuario_Id"))

            Qry.From(New TFrom("INV_Conteo_Encabezado", "A", True))

            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
            Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
            Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
            Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
            Qry.Where(New TField("A", "Conteo_Estado"), OperadoresFiltros.igual, New TValue("GU"))
            If Qry.Open Then
                If Qry.Rowcount > 0 Then
                    Me._Eof = False
                    ' Clear runs before both tables are added so that Insert finds exactly these
                    ' Encabezado and Detalle tables by name.
                    Me.Clear()
                    Qry.Data.TableName = "Encabezado"
                    Me._Data.Tables.Add(Qry.Data)

                    QryDet.Selected(New TField("A", "Articulo_id"))
                    QryDet.Selected(New TValue(0, "Conteo"))
                    QryDet.From(New TFrom("INV_Conteo_Detalle", "A", True))
                    QryDet.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
                    QryDet.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
                    QryDet.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
                    QryDet.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
                    QryDet.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
                    If QryDet.Open Then
                        QryDet.Data.TableName = "Detalle"
                        Me._Data.Tables.Add(QryDet.Data)
                        ' Insert logs its own failure and sets _MsgError, so only the False is
                        ' passed up here.
                        If Not Me.Insert Then
                            Return False
                        End If
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QryDet.MSG_Error, "GuardarPorConteo")
                        Me._MsgError = QryDet.MSG_Error
                        Return False
                    End If
                Else
                    ' An empty result covers both a missing main count and one that is not in GU;
                    ' both cases report this same message.
                    Me._MsgError = "El conteo ya fue aplicado"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "GuardarPorConteo")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites Detalle_Conteo of one sub-count line with _ColsDetalle.Conteo, matched on the
    ''' seven key columns including Articulo_id. It does not check RowAfected, so an article absent
    ''' from the sub-count still returns True when Execute succeeds; Modify_Detail_Mas_Uno is the
    ''' variant that checks.
    ''' </summary>
    Public Function Modify_Detail() As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)
            Upd.Table = "INV_SubConteo_Detalle"
            Upd.setValue("Detalle_Conteo", New TValue(Me._ColsDetalle.Conteo))
            Upd.Where(New TField("Emp_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Emp_id))
            Upd.Where(New TField("Suc_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Suc_id))
            Upd.Where(New TField("Bodega_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Bodega_id))
            Upd.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Tipo))
            Upd.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Conteo_id))
            Upd.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.SubConteo_id))
            Upd.Where(New TField("Articulo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Articulo_id))
            If Upd.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Modify_Detail")
                Me._MsgError = Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 17/01/2025 validaciones nuevas para el conteo lote TF ejem. 430.586
    ''' </summary>
    Public Function SubConteo_ActualizaDetalle_LoteTF(pUsuarioId As Integer) As Boolean
        ' Replaces one article's lot rows in the sub-count with the rows of _Data's DataMatrix
        ' table, without opening a transaction here. The delete uses _ColsDetalle's key and
        ' Articulo_id. Each insert takes Articulo_id, Lote, Cantidad, Vence and Fecha_Vencimiento
        ' from its DataMatrix row and stamps pUsuarioId and Now. An empty DataMatrix only deletes,
        ' and a missing DataMatrix table changes nothing and returns True.
        Try

            If Me._Data.Tables.Contains("DataMatrix") Then
                If Me._Data.Tables("DataMatrix").Rows.Count > 0 Then
                    Dim del As New TDelete(Me._Transaccion.Conexion)
                    Dim ins As TInsert
                    del.Table = "Inv_SubConteo_Detalle_Lote"
                    del.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Emp_id))
                    del.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Suc_id))
                    del.Where(New TField("Bodega_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Bodega_id))
                    del.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Tipo))
                    del.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Conteo_id))
                    del.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.SubConteo_id))
                    del.Where(New TField("Articulo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Articulo_id))
                    If del.Execute Then
                        ' The insert object is created only after the delete succeeds and then
                        ' reused; Clear at the top of each pass resets it from the previous row.
                        ins = New TInsert(Me._Transaccion.Conexion)

                        For Each dr As DataRow In Me._Data.Tables("DataMatrix").Rows
                            ins.Clear()
                            ins.Table = "Inv_SubConteo_Detalle_Lote"
                            ins.Into("Emp_Id", New TValue(Me._ColsDetalle.Emp_id))
                            ins.Into("Suc_id", New TValue(Me._ColsDetalle.Suc_id))
                            ins.Into("Bodega_id", New TValue(Me._ColsDetalle.Bodega_id))
                            ins.Into("Conteo_Tipo", New TValue(Me._ColsDetalle.Tipo))
                            ins.Into("Conteo_id", New TValue(Me._ColsDetalle.Conteo_id))
                            ins.Into("SubConteo_id", New TValue(Me._ColsDetalle.SubConteo_id))
                            ins.Into("Articulo_id", New TValue(dr("Articulo_id")))
                            ins.Into("Lote_Numero", New TValue(dr("Lote")))
                            ins.Into("Lote_Cantidad", New TValue(dr("Cantidad")))
                            ins.Into("Lote_Vence", New TValue(dr("Vence")))
                            ins.Into("Lote_Fecha_Vencimiento", New TValue(dr("Fecha_Vencimiento")))
                            ins.Into("Usuario_Id", New TValue(pUsuarioId))
                            ins.Into("Fecha_Actualizacion", New TValue(Now))
                            If Not ins.Execute Then
                                ' The message carries the generated SQL so the log shows which row
                                ' failed. The throw skips the remaining rows and lands in the
                                ' catch, which returns False while the earlier inserts have
                                ' already executed.
                                Throw New Exception("SubConteo_ActualizaDetalle_LoteTF " & ins.MSG_Error & " " & ins.SQL)
                            End If
                        Next
                    Else
                        Throw New Exception("SubConteo_ActualizaDetalle_LoteTF " & del.MSG_Error & " " & del.SQL)
                    End If
                Else
                    ' DataMatrix exists but is empty: the article's stored lots are removed and
                    ' none are written back.
                    Dim del As New TDelete(Me._Transaccion.Conexion)
                    del.Table = "Inv_SubConteo_Detalle_Lote"
                    del.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Emp_id))
                    del.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Suc_id))
                    del.Where(New TField("Bodega_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Bodega_id))
                    del.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Tipo))
                    del.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Conteo_id))
                    del.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.SubConteo_id))
                    del.Where(New TField("Articulo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Articulo_id))
                    If del.Execute Then

                    Else
                        Throw New Exception("SubConteo_ActualizaDetalle_LoteTF " & del.MSG_Error & " " & del.SQL)
                    End If

                End If
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves one line's quantity and, when DataMatrix has rows, that article's lots, all inside one
    ''' transaction. Lots are replaced first by deleting only _ColsDetalle.Articulo_id's rows and
    ''' inserting the DataMatrix rows; Detalle_Conteo is updated after that. Unlike
    ''' SubConteo_ActualizaDetalle_LoteTF, an empty or missing DataMatrix leaves the existing lot
    ''' rows untouched.
    ''' </summary>
    Public Function ModificaDetalle_Web(pUsuarioId As Integer) As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)

            'LOTES
            Me._Transaccion.BeginTransaction()
            If Me._Data.Tables.Contains("DataMatrix") Then
                If Me._Data.Tables("DataMatrix").Rows.Count > 0 Then
                    If Eliminar_SubConteo_Detalle_Lote(Me._ColsDetalle.Articulo_id) Then
                        ' A failed batch insert rolls back the delete and returns False. A failed
                        ' delete shows only in _MsgError and the message log.
                        If Not Insertar_SubConteo_Detalle_Lote(pUsuarioId) Then
                            Me._Transaccion.RollBack()
                            Return False
                        End If
                    End If
                End If
            End If
            'FIN LOTES
            '****************************************
            Upd.Table = "INV_SubConteo_Detalle"
            Upd.setValue("Detalle_Conteo", New TValue(Me._ColsDetalle.Conteo))
            Upd.Where(New TField("Emp_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Emp_id))
            Upd.Where(New TField("Suc_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Suc_id))
            Upd.Where(New TField("Bodega_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Bodega_id))
            Upd.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Tipo))
            Upd.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Conteo_id))
            Upd.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.SubConteo_id))
            Upd.Where(New TField("Articulo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Articulo_id))
            If Upd.Execute Then
                ' This Commit also covers the lot delete and inserts above, so quantity and lots
                ' become visible together.
                Me._Transaccion.Commit()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "ModificaDetalle_Web")
                Me._MsgError = Upd.MSG_Error
                Me._Transaccion.RollBack()
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Adds one to Detalle_Conteo inside the database with Detalle_Conteo + 1, counting each scan
    ''' from the stored value instead of from _ColsDetalle.Conteo; a line at 4 becomes 5. A
    ''' RowAfected of 0 means the sub-count has no line with this key and Articulo_id, and that case
    ''' is reported with its own message.
    ''' </summary>
    Public Function Modify_Detail_Mas_Uno() As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)
            Upd.Table = "INV_SubConteo_Detalle"
            Upd.setValue("Detalle_Conteo", New TExpOperation(New TField("Detalle_Conteo"), OperacionExp.Suma, New TValue(1)))
            Upd.Where(New TField("Emp_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Emp_id))
            Upd.Where(New TField("Suc_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Suc_id))
            Upd.Where(New TField("Bodega_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Bodega_id))
            Upd.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Tipo))
            Upd.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Conteo_id))
            Upd.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.SubConteo_id))
            Upd.Where(New TField("Articulo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Articulo_id))
            If Upd.Execute Then
                If Upd.RowAfected > 0 Then
                    Return True
                Else
                    Me._MsgError = "El artículo no pertenece al conteo"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Modify_Detail_Mas_Uno")
                Me._MsgError = Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts the sub-count headers Col.Usuario owns in the main count given by Col's first five
    ''' key fields; a user with sub-counts 2 and 5 gets 2. A DBNull result and a failed query both
    ''' give 0, so 0 does not separate an error from having no sub-counts. There is no Try here, so
    ''' exceptions from the query reach the caller.
    ''' </summary>
    Public Function SubConteo_X_Usuario() As Integer
        Dim Q As New TQuery(Me._Transaccion.Conexion)
        Q.Selected(New TCount(New TField("A", "SubConteo_id"), "Total"))
        Q.From(New TFrom("INV_SubConteo_Encabezado", "A", True))
        Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Col.Emp_id))
        Q.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Col.Suc_id))
        Q.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Col.Bodega_id))
        Q.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Col.Tipo))
        Q.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Col.Conteo_id))
        Q.Where(New TField("A", "SubConteo_Usuario"), OperadoresFiltros.igual, New TValue(Col.Usuario))
        If Q.Open Then
            If IsDBNull(Q.Data.Rows(0).Item(0)) Then
                Return 0
            Else
                ' The count arrives as an Object and is converted to the Integer return type on
                ' return.
                Return Q.Data.Rows(0).Item(0)
            End If
        Else
            Return 0
        End If
    End Function
#End Region

#Region "Metodos privados"
    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols after Initialize, using the table's own
    ''' column names such as Conteo_Tipo and SubConteo_Usuario rather than aliases. Callers must
    ''' have placed the header query result first in _Data, as ListKey does after Clear.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ''DataSet_Load
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_id = .Item("Emp_id")
            Me._Cols.Suc_id = .Item("Suc_id")
            Me._Cols.Bodega_id = .Item("Bodega_id")
            Me._Cols.Tipo = .Item("Conteo_Tipo")
            Me._Cols.Conteo_id = .Item("Conteo_id")
            Me._Cols.SubConteo_id = .Item("SubConteo_id")
            Me._Cols.Usuario = .Item("SubConteo_Usuario")
            Me._Cols.Fecha = .Item("SubConteo_Fecha")
            Me._Cols.Estado = .Item("SubConteo_Estado")
            Me._Cols.Fecha_Aplica = .Item("SubConteo_Fecha_Aplica")
        End With
    End Sub

    ''' <summary>
    ''' Numbers sub-counts within one main count as the current maximum plus 1. For example,
    ''' existing ids 1, 2 and 3 give 4, and none gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Filters on Col's key, so Insertar_Encabezado must set Emp_id through Conteo_id on _Cols
        ' before calling here.
        Dim Q As New TQuery(Me._Transaccion.Conexion)
        Q.Selected(New TMax(New TField("A", "SubConteo_id"), "Maximo"))
        Q.From(New TFrom("Inv_SubConteo_Encabezado", "A", True))
        Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Col.Emp_id))
        Q.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Col.Suc_id))
        Q.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Col.Bodega_id))
        Q.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Col.Tipo))
        Q.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Col.Conteo_id))
        If Q.Open Then
            If IsDBNull(Q.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Q.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query throws instead of returning a number. Inside Insert this reaches
            ' Insertar_Encabezado's catch, which returns False and leads to the rollback.
            Throw New Exception(Q.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Adds the lines of the sub-count in _Cols as table SubConteo_Detalle, sorted by article name,
    ''' then the sub-count's lots as ConteoDetalleLote. Each line carries article data from
    ''' Articulo_Info and Detalle_Conteo renamed to Conteo. _Cols.Estado is repeated on every line
    ''' as Detalle_Estado, so Estado must already be set. There is no Try block, so exceptions reach
    ''' the catch of Cargar or ListKey.
    ''' </summary>
    Protected Function Determinar_Detalle() As Boolean
        Dim J As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "I", True)
        J.Where(New TField("I", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
        J.Where(New TField("I", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_id"))
        ' Only images flagged Imagen_Principal = 1 take part in the join.
        J.Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.igual, New TValue(1))
        Dim jx As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "E", True)
        jx.Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
        jx.Where(New TField("E", "Suc_Id"), OperadoresFiltros.igual, New TField("A", "Suc_id"))
        jx.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.igual, New TField("A", "Bodega_id"))
        jx.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_id"))
        Dim Qry As New TQuery(Me._Transaccion.Conexion)
        Qry.Selected(New TField("A", "Emp_id"))
        Qry.Selected(New TField("A", "Suc_id"))
        Qry.Selected(New TField("A", "Bodega_id"))
        Qry.Selected(New TField("A", "Conteo_Tipo", "Tipo"))
        Qry.Selected(New TField("A", "Conteo_id"))
        Qry.Selected(New TField("A", "SubConteo_id"))
        Qry.Selected(New TField("A", "Articulo_id"))
        Qry.Selected(New TField("B", "Articulo_Nombre"))
        Qry.Selected(New TField("A", "Detalle_Conteo", "Conteo"))
        Qry.Selected(New TField("B", "Articulo_Decimales"))
        Qry.Selected(New TField("B", "Articulo_Aplica_Lote"))
        Qry.Selected(New TField("B", "Articulo_Vence"))
        Qry.Selected(New TField("B", "Articulo_Dias_Vence"))
        Qry.Selected(New TValue(Me._Cols.Estado, "Detalle_Estado"))
        ' The image and warehouse-position joins are LEFT joins wrapped in IsNull with an empty
        ' string, so a line without a principal image or an Articulo_x_Bodega row still appears,
        ' with blank values.
        Qry.Selected(New TIsNull(New TField("E", "AxB_Posicion_A1", "AxB_Posicion_A1"), New TValue(""), "AxB_Posicion_A1"))
        Qry.Selected(New TIsNull(New TField("E", "AxB_Posicion_A2", "AxB_Posicion_A2"), New TValue(""), "AxB_Posicion_A2"))
        Qry.Selected(New TIsNull(New TField("E", "AxB_Posicion_A3", "AxB_Posicion_A3"), New TValue(""), "AxB_Posicion_A3"))
        Qry.Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))
        Qry.From(New TFrom("Articulo_Info", "B", True))
        Qry.From(New TFrom("INV_SubConteo_Detalle", "A", True))
        Qry.From(J)
        Qry.From(jx)
        Qry.Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
        Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
        Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
        Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
        Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
        Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
        Qry.Where(New TField("A", "SubConteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.SubConteo_id))
        Qry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.igual, New TField("B", "Articulo_id"))
        Qry.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)
        If Qry.Open Then
            Qry.Data.TableName = "SubConteo_Detalle"
            Me._Data.Tables.Add(Qry.Data)
            ' Lots are read for the whole sub-count, not one article. A failed lot query returns
            ' Nothing and is only logged: the lines stay in _Data and the method still returns
            ' True.
            Dim dt As DataTable = Consultar_SubConteo_Detalle_Lote()
            If Not IsNothing(dt) Then
                Me._Data.Tables.Add(dt)
            End If
            Return True
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Determinar_Detalle")
            Me._MsgError = Qry.MSG_Error
            Return False
        End If

    End Function

    ''' <summary>
    ''' Loads the main count header for Col's key, whatever its state, as Conteo_Encabezado, then
    ''' its lines through Cargar_Conteo_Detalle. Cargar uses it when the user has no sub-count.
    ''' Clear runs only when the header exists, so after "No hay datos" _Data still holds whatever
    ''' it held before.
    ''' </summary>
    Protected Function Cargar_Conteo() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Suc_id"))
            Qry.Selected(New TField("A", "Bodega_id"))
            Qry.Selected(New TField("A", "Conteo_Tipo"))
            Qry.Selected(New TField("A", "Conteo_id"))
            Qry.Selected(New TField("A", "Conteo_Fecha_Inicio"))
            Qry.Selected(New TField("A", "Conteo_Fecha"))
            Qry.Selected(New TField("A", "Conteo_Estado"))
            Qry.Selected(New TField("A", "Conteo_Tipo_TF"))

            Qry.From(New TFrom("INV_Conteo_Encabezado", "A", True))
            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Col.Emp_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Col.Suc_id))
            Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Col.Bodega_id))
            Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Col.Tipo))
            Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Col.Conteo_id))
            If Qry.Open Then
                If Qry.Rowcount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Qry.Data.TableName = "Conteo_Encabezado"
                    Me._Data.Tables.Add(Qry.Data)
                    Return Cargar_Conteo_Detalle()
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Cargar_Conteo")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Produces the main count's lines with the column names Determinar_Detalle uses: Tipo,
    ''' SubConteo_id and Conteo, the last taken from Detalle_Existencia_Conteo. The lot, expiry and
    ''' state columns are not selected. Articulo_X_Bodega is joined through WHERE equalities rather
    ''' than a LEFT join, so articles without a warehouse row for this branch and warehouse are left
    ''' out. Sorting follows positions A1, A2 and A3, then the article name.
    ''' </summary>
    Protected Function Cargar_Conteo_Detalle() As Boolean
        Dim J As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "I", True)
        J.Where(New TField("I", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
        J.Where(New TField("I", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_id"))
        J.Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.igual, New TValue(1))
        Dim Qry As New TQuery(Me._Transaccion.Conexion)
        Qry.Selected(New TField("A", "Emp_id"))
        Qry.Selected(New TField("A", "Suc_id"))
        Qry.Selected(New TField("A", "Bodega_id"))
        Qry.Selected(New TField("A", "Conteo_Tipo", "Tipo"))
        Qry.Selected(New TField("A", "Conteo_id"))
        ' A constant 0 fills SubConteo_id, a value GetNext_Identity never assigns because its
        ' numbering starts at 1.
        Qry.Selected(New TValue(0, "SubConteo_id"))
        Qry.Selected(New TField("A", "Articulo_id"))
        Qry.Selected(New TField("B", "Articulo_Nombre"))
        Qry.Selected(New TField("A", "Detalle_Existencia_Conteo", "Conteo"))
        Qry.Selected(New TField("B", "Articulo_Decimales"))
        Qry.Selected(New TField("C", "AxB_Posicion_A1"))
        Qry.Selected(New TField("C", "AxB_Posicion_A2"))
        Qry.Selected(New TField("C", "AxB_Posicion_A3"))
        Qry.Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))
        Qry.From(New TFrom("Articulo_Info", "B", True))
        Qry.From(New TFrom("INV_Conteo_Detalle", "A", True))
        Qry.From(J)
        Qry.From(New TFrom("Articulo_X_Bodega", "C", True))
        Qry.Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
        Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
        Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
        Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
        Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
        Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
        Qry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.igual, New TField("B", "Articulo_id"))
        ' CARGAR PRODUCTOS POSICION 1
        Qry.Where(New TField("C", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
        Qry.Where(New TField("C", "Suc_id"), OperadoresFiltros.igual, New TField("A", "Suc_id"))
        Qry.Where(New TField("C", "Bodega_id"), OperadoresFiltros.igual, New TField("A", "Bodega_id"))
        Qry.Where(New TField("C", "Articulo_id"), OperadoresFiltros.igual, New TField("A", "Articulo_id"))
        '*******************************************'
        Qry.OrdenBy(New TField("C", "AxB_Posicion_A1"), TipoOrden.Ascendente)
        Qry.OrdenBy(New TField("C", "AxB_Posicion_A2"), TipoOrden.Ascendente)
        Qry.OrdenBy(New TField("C", "AxB_Posicion_A3"), TipoOrden.Ascendente)
        Qry.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)
        If Qry.Open Then
            Qry.Data.TableName = "Conteo_Detalle"
            Me._Data.Tables.Add(Qry.Data)
            Return True
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Cargar_Conteo_Detalle")
            Me._MsgError = Qry.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads every lot row of the sub-count in _Cols, across all articles. The columns are aliased
    ''' to Articulo_id, Lote, Cantidad, Vence and Fecha_Vencimiento, the same names the lot insert
    ''' methods read from DataMatrix rows. Failures are logged and return Nothing without setting
    ''' _MsgError, and Determinar_Detalle then adds no lot table.
    ''' </summary>
    Private Function Consultar_SubConteo_Detalle_Lote() As DataTable
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Qry.Selected(New TField("A", "Articulo_id"))
            Qry.Selected(New TField("A", "Lote_Numero", "Lote"))
            Qry.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            Qry.Selected(New TField("A", "Lote_Vence", "Vence"))
            Qry.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
            Qry.From(New TFrom("INV_SubConteo_Detalle_Lote", "A", True))
            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Col.Emp_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Col.Suc_id))
            Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Col.Bodega_id))
            Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Col.Tipo))
            Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Col.Conteo_id))
            Qry.Where(New TField("A", "SubConteo_id"), OperadoresFiltros.igual, New TValue(Col.SubConteo_id))
            If Qry.Open Then
                Qry.Data.TableName = "ConteoDetalleLote"
                Return Qry.Data
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Consultar_SubConteo_Detalle_Lote")
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Consultar_SubConteo_Detalle_Lote")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the first Encabezado row, copies its key into _Cols, then takes a fresh SubConteo_id
    ''' from GetNext_Identity. That order matters because GetNext_Identity filters on those _Cols
    ''' fields. Date, state, apply date and user come straight from the row. The id is computed and
    ''' inserted inside Insert's transaction, so a failure in the detail step rolls this header back
    ''' too.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim Ins As New TInsert(Me._Transaccion.Conexion)
            With Me._Data.Tables("Encabezado").Rows(0)
                Me._Cols.Emp_id = .Item("Emp_Id")
                Me._Cols.Suc_id = .Item("Suc_Id")
                Me._Cols.Bodega_id = .Item("Bodega_Id")
                Me._Cols.Tipo = .Item("Tipo")
                Me._Cols.Conteo_id = .Item("Conteo_Id")
                Me._Cols.SubConteo_id = Me.GetNext_Identity
                Ins.Table = "INV_SubConteo_Encabezado"
                Ins.Into("Emp_id", New TValue(Me._Cols.Emp_id))
                Ins.Into("Suc_id", New TValue(Me._Cols.Suc_id))
                Ins.Into("Bodega_id", New TValue(Me._Cols.Bodega_id))
                Ins.Into("Conteo_Tipo", New TValue(Me._Cols.Tipo))
                Ins.Into("Conteo_id", New TValue(Me._Cols.Conteo_id))
                Ins.Into("SubConteo_id", New TValue(Me._Cols.SubConteo_id))
                Ins.Into("SubConteo_Fecha", New TValue(.Item("Fecha")))
                Ins.Into("SubConteo_Estado", New TValue(.Item("Estado")))
                Ins.Into("SubConteo_Fecha_Aplica", New TValue(.Item("Fecha_Aplica")))
                Ins.Into("SubConteo_Usuario", New TValue(.Item("Usuario_Id")))

                If Ins.Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Ins.MSG_Error, "Insertar_Encabezado")
                    Me._MsgError = Ins.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one INV_SubConteo_Detalle row per Detalle row. The whole key comes from _Cols,
    ''' including the SubConteo_id that Insertar_Encabezado just assigned; only Articulo_Id and
    ''' Conteo come from the row. The first failure returns False and Insert rolls everything back.
    ''' An empty Detalle table inserts nothing and returns True.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim ins As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            For Each dr As DataRow In Me._Data.Tables("Detalle").Rows
                ins.Table = "INV_SubConteo_Detalle"
                ins.Into("Emp_id", New TValue(Me._Cols.Emp_id))
                ins.Into("Suc_id", New TValue(Me._Cols.Suc_id))
                ins.Into("Bodega_id", New TValue(Me._Cols.Bodega_id))
                ins.Into("Conteo_Tipo", New TValue(Me._Cols.Tipo))
                ins.Into("Conteo_id", New TValue(Me._Cols.Conteo_id))
                ins.Into("SubConteo_id", New TValue(Me._Cols.SubConteo_id))
                ins.Into("Articulo_Id", New TValue(dr("Articulo_Id")))
                ins.Into("Detalle_Conteo", New TValue(dr("Conteo")))
                If ins.Execute Then
                    ' Clear after each successful insert resets the reused TInsert before the next
                    ' row adds its own values.
                    ins.Clear()
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ins.MSG_Error, "Insertar_Detalle")
                    Me._MsgError = ins.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _ColsDetalle from the first row of _Data.Tables(0) after Initialize; both scan methods
    ''' add their result after Clear, so that row is the scan. Tipo and SubConteo_id are not read
    ''' from the row, so they keep the values Initialize gives them. Conteo comes from the
    ''' Detalle_Conteo column that both scans provide.
    ''' </summary>
    Protected Sub Record_Load_Detalle()
        ''DataSet_Load
        Me._ColsDetalle.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._ColsDetalle.Emp_id = .Item("Emp_id")
            Me._ColsDetalle.Suc_id = .Item("Suc_id")
            Me._ColsDetalle.Bodega_id = .Item("Bodega_id")
            Me._ColsDetalle.Conteo_id = .Item("Conteo_id")
            Me._ColsDetalle.Articulo_id = .Item("Articulo_id")
            Me._ColsDetalle.Articulo_Nombre = .Item("Articulo_Nombre")
            Me._ColsDetalle.Conteo = .Item("Detalle_Conteo")
            Me._ColsDetalle.Articulo_Decimales = .Item("Articulo_Decimales")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when the main count for _Cols' key has Conteo_Estado equal to AP. A
    ''' missing header, a failed query or an exception all return False, which Aplicar treats as not
    ''' applied and carries on, although _MsgError is set in those cases.
    ''' </summary>
    Private Function ConteoAplicado() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)
            Qry.Selected(New TField("A", "Conteo_Estado"))
            Qry.From(New TFrom("INV_Conteo_Encabezado", "A", True))
            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Suc_id))
            Qry.Where(New TField("A", "Bodega_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Bodega_id))
            Qry.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._Cols.Tipo))
            Qry.Where(New TField("A", "Conteo_id"), OperadoresFiltros.igual, New TValue(Me._Cols.Conteo_id))
            If Qry.Open Then
                If Qry.Rowcount > 0 Then
                    Me._Eof = False
                    Return (Qry.Data.Rows(0)("Conteo_Estado") = "AP") ' DEVUELVE TRUE SI EL CONTEO PRINCIPAL YA FUE APLICADO
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 18/02/2025 Elimina registros de recuento de lotes/series asociados a un subconteo y articulo especificos.
    ''' </summary>
    ''' <param name="pArticulo_Id"> Clave del código de un artículo.</param>
    Private Function Eliminar_SubConteo_Detalle_Lote(Optional pArticulo_Id As String = "") As Boolean
        ' When no article id is passed, the Articulo_id filter is skipped and every lot row of the
        ' sub-count matches. A failed delete throws into the catch below, which logs the message
        ' with its SQL, sets _MsgError and returns False.
        Try
            Dim Del As New TDelete(Me._Transaccion.Conexion)
            Del.Table = "Inv_SubConteo_Detalle_Lote"
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Emp_id))
            Del.Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Suc_id))
            Del.Where(New TField("Bodega_Id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Bodega_id))
            Del.Where(New TField("Conteo_Tipo"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Tipo))
            Del.Where(New TField("Conteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.Conteo_id))
            Del.Where(New TField("SubConteo_id"), OperadoresFiltros.igual, New TValue(Me._ColsDetalle.SubConteo_id))
            If pArticulo_Id <> "" Then
                Del.Where(New TField("Articulo_id"), OperadoresFiltros.igual, New TValue(pArticulo_Id))
            End If
            If Del.Execute Then
                Return True
            Else
                Throw New Exception("Eliminar_SubConteo_Detalle_Lote " & Del.MSG_Error & " " & Del.SQL)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts one lot row per DataMatrix row, with the sub-count key from _ColsDetalle, the
    ''' article taken from the row itself, and stamps of pUsuarioId and Now. It opens no transaction
    ''' of its own. A missing or empty DataMatrix returns True with nothing inserted, and the first
    ''' failed insert throws into the catch and returns False.
    ''' </summary>
    Private Function Insertar_SubConteo_Detalle_Lote(pUsuarioId As Integer) As Boolean
        Try

            If Me._Data.Tables.Contains("DataMatrix") Then
                If Me._Data.Tables("DataMatrix").Rows.Count > 0 Then
                    Dim ins As New TInsert(Me._Transaccion.Conexion)
                    For Each dr As DataRow In Me._Data.Tables("DataMatrix").Rows
                        ins.Clear()
                        ins.Table = "Inv_SubConteo_Detalle_Lote"
                        ins.Into("Emp_Id", New TValue(Me._ColsDetalle.Emp_id))
                        ins.Into("Suc_id", New TValue(Me._ColsDetalle.Suc_id))
                        ins.Into("Bodega_id", New TValue(Me._ColsDetalle.Bodega_id))
                        ins.Into("Conteo_Tipo", New TValue(Me._ColsDetalle.Tipo))
                        ins.Into("Conteo_id", New TValue(Me._ColsDetalle.Conteo_id))
                        ins.Into("SubConteo_id", New TValue(Me._ColsDetalle.SubConteo_id))
                        ins.Into("Articulo_id", New TValue(dr("Articulo_id")))
                        ins.Into("Lote_Numero", New TValue(dr("Lote")))
                        ins.Into("Lote_Cantidad", New TValue(dr("Cantidad")))
                        ins.Into("Lote_Vence", New TValue(dr("Vence")))
                        ins.Into("Lote_Fecha_Vencimiento", New TValue(dr("Fecha_Vencimiento")))
                        ins.Into("Usuario_Id", New TValue(pUsuarioId))
                        ins.Into("Fecha_Actualizacion", New TValue(Now))
                        If Not ins.Execute Then
                            Throw New Exception("Insertar_SubConteo_Detalle_Lote " & ins.MSG_Error & " " & ins.SQL)
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
