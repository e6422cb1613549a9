' Reads and writes inventory claim lines in the Inv_Reclamo table, where each line is keyed by
' company, claim number and detail number. The shared TRegReclamo buffer in _Cols carries key and
' column values into Insert, ListKey and Dividir, while List and ListKey put query results into
' _Data. Guardar_Reclamos and Aplicar_Reclamos take a caller-supplied DataSet instead and update
' one database row per DataRow. Aplicar_Reclamos is the only method here that opens and commits
' its own transaction. Errors are caught inside each method, logged through Save_Msg and copied to
' _MsgError, and the method then returns False or -1 rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TReclamo
    Inherits TManagerTable

#Region " Atributos "
    ''' <summary>
    ''' Single buffer shared by every member, so callers must fill the key fields (Emp_Id,
    ''' Reclamo_Id, Detalle_Id and others) before calling Insert, ListKey or Dividir; List and an
    ''' empty ListKey reset it with Initialize.
    ''' </summary>
    Private _Cols As TRegReclamo 'Variable que indica cual es la columnas de la tabla y a su vez de la clase
#End Region


    ''' <summary>
    ''' Hands the connection to TManagerTable, whose _Transaccion supplies the connection used by
    ''' every query built in this class.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Starts with an empty buffer, so Col can be filled before the first call.
        _Cols = New TRegReclamo
    End Sub

#Region " Propiedades "

    ''' <summary>
    ''' Replacing the buffer through Set changes what later Insert, ListKey and Dividir calls read,
    ''' because they all use _Cols directly.
    ''' </summary>
    Public Property Col() As TRegReclamo
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegReclamo)
            _Cols = Value
        End Set
    End Property
#End Region

#Region " Propiedades de todos los documentos "
    ''' <summary>
    ''' Public default codes; "GU" is the same saved-state code that List maps to "Guardado" and
    ''' Dividir requires before splitting.
    ''' </summary>
    Public _EstadoGuardado As String = "GU"
    Public _TipoTraslado As String = "Traslado"
    Public _MotivoSobrante As String = "Sobrante"
    Public _MotivoFaltante As String = "Faltante"
#End Region


    ''' <summary>
    ''' Inserts one claim line from _Cols and returns True on success; on failure it logs the error,
    ''' sets _MsgError and returns False instead of throwing.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            'Primero se obtien el Id  de la tabla
            Dim InsertReclamo As New TInsert(_Transaccion.Conexion)
            ' A zero Reclamo_Id starts a new claim whose number is the company's highest
            ' No_Reclamo plus one (7 becomes 8); Detalle_Id is then taken unchanged from the
            ' buffer. A non-zero Reclamo_Id adds a line to that existing claim under the next
            ' detail number.
            If _Cols.Reclamo_Id = 0 Then
                _Cols.Reclamo_Id = GetNext_Identity()
            Else
                ' GetNext_Detalle reads Reclamo_Id and Emp_Id from _Cols, so both must already be
                ' set here; a failed query throws and ends in the Catch below.
                _Cols.Detalle_Id = GetNext_Detalle() 'obtener el consecutivo del detello 
            End If
            With InsertReclamo
                .Table = "Inv_Reclamo"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("No_Reclamo", New TValue(_Cols.Reclamo_Id))
                .Into("Detalle_Id", New TValue(_Cols.Detalle_Id))
                ' The creation date comes from the database server's getdate() expression, not
                ' from the client clock or _Cols.Fecha.
                .Into("Fecha", New TField("getdate()"))
                .Into("Usuario_Crea", New TValue(_Cols.Usuario_Crea))
                .Into("Estado", New TValue(_Cols.Estado))
                .Into("Suc_Id_Origen", New TValue(_Cols.Suc_Id_Origen))
                .Into("Suc_Id_Destino", New TValue(_Cols.Suc_Id_Destino))
                .Into("Tipo", New TValue(_Cols.Tipo))
                .Into("No_Documento", New TValue(_Cols.No_Documento))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Costo_Unitario", New TValue(_Cols.Costo_Unitario))
                .Into("Precio_Unitario", New TValue(_Cols.Precio_Unitario))
                .Into("Cantidad_Enviada", New TValue(_Cols.Cantidad_Enviada))
                .Into("Cantidad_Recibida", New TValue(_Cols.Cantidad_Recibida))
                .Into("Cantidad_Reclamo", New TValue(_Cols.Cantidad_Reclamo))
                .Into("Motivo_Id", New TValue(_Cols.Motivo_Id))
                .Into("Fecha_Vencimiento", New TValue(_Cols.Fecha_Vencimiento))
                .Into("Observaciones", New TValue(_Cols.Observaciones))
                .Into("Solucion", New TValue(_Cols.Solucion))
                .Into("Fecha_Solucion", New TValue(_Cols.Fecha_Solucion))
                .Into("Usuario_Soluciona", New TValue(_Cols.Usuario_Soluciona))
                .Into("Comentarios", New TValue(_Cols.Comentarios))
                .Into("Bodega_Id_Origen", New TValue(_Cols.Bodega_Id_Origen))
                .Into("Bodega_Id_Destino", New TValue(_Cols.Bodega_Id_Destino))
                .Into("Condicion_Danio", New TValue(_Cols.Condicion_Danio))

                ' Turning a failed Execute into an exception sends it to the single Catch, so both
                ' failure paths log and return False the same way.
                If .Execute() = False Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return True

        Catch ex As Exception
            ' Save_Msg records the error against this object and method name, and _MsgError keeps
            ' the text for the caller to display.
            Save_Msg(Me, ex.Message(), "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Looks up Detalle_Id for the line that matches the four-part key of company, claim, document
    ''' and article held in _Cols. On a match it loads the buffer through Record_Load and clears
    ''' _Eof.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim ListK As New TQuery(_Transaccion.Conexion)
            ListK.Selected(New TField("A", "Detalle_Id"))
            ListK.From(New TFrom("Inv_Reclamo", "A", True))
            ' All four filters must match, so a buffer with an unset No_Documento or Articulo_Id
            ' finds nothing and takes the empty branch.
            ListK.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ListK.Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(_Cols.Reclamo_Id))
            ListK.Where(New TField("No_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.No_Documento))
            ListK.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If ListK.Open Then
                If ListK.RowCount > 0 Then
                    _Eof = False
                    ' Clear must come before the Add so that the new result is table 0, which is
                    ' the table Record_Load reads.
                    Clear()
                    _Data.Tables.Add(ListK.Data)
                    ' Only the first matching row is loaded into the buffer, even when the key
                    ' matches several detail lines.
                    Record_Load()
                    Return True
                Else
                    ' With no rows the buffer is reset and False is returned, so callers can tell
                    ' "not found" apart from an error only through _Eof and the "No hay datos"
                    ' message.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A query that fails to open is logged under the name ListKey and reported as
                ' False, the same way as a thrown exception.
                Save_Msg(Me, ListK.MSG_Error, "ListKey")
                _MsgError = ListK.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the claim listing for a screen by joining names for article, users, branches,
    ''' warehouses and motive to each line. It filters by company, date range and optional claim,
    ''' branch, state and article text, and leaves the result in _Data.
    ''' </summary>
    Public Overrides Function List(ByVal pParam As ParamFilter) As Boolean
        Try
            ' State codes become readable labels; the default is an empty string, so any code
            ' other than GU, AP, AN or RE shows as blank.
            Dim caseEstado As New TCase(New TField("IR", "Estado"), New TValue(""), "Estado")
            With caseEstado
                .AddWhen(New TValue("GU"), New TValue("Guardado"))
                .AddWhen(New TValue("AP"), New TValue("Aplicado"))
                .AddWhen(New TValue("AN"), New TValue("Anulado"))
                .AddWhen(New TValue("RE"), New TValue("Resuelto"))
            End With

            ' The default is "Pendiente", so a NULL or unrecognised Solucion is shown as pending.
            Dim caseSolucion As New TCase(New TField("IR", "Solucion"), New TValue("Pendiente"), "Solucion")
            With caseSolucion
                .AddWhen(New TValue("Pendiente"), New TValue("Pendiente"))
                .AddWhen(New TValue("Procede"), New TValue("Procede"))
                .AddWhen(New TValue("No Procede"), New TValue("No Procede"))
            End With


            ' Totals are unit value times claimed quantity; below they are wrapped in TAbs, so a
            ' unit cost of 2.5 with quantity -4 gives Costo_Total 10 and not -10.
            Dim expOpCosto As New TExpOperation(New TField("IR", "Costo_Unitario"), OperacionExp.Mult, New TField("IR", "Cantidad_Reclamo"), "Costo_Total")
            Dim expOpPrecio As New TExpOperation(New TField("IR", "Precio_Unitario"), OperacionExp.Mult, New TField("IR", "Cantidad_Reclamo"), "Precio_Total")

            ' Inner joins drop any claim line that has no matching article, creating user, origin
            ' or destination branch, origin or destination warehouse, or motive, so such lines
            ' never appear in the list.
            Dim joinArticulo As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)
            With joinArticulo
                .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("IR", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With
            Dim joinSeg_Usuario As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "SU", True)
            With joinSeg_Usuario
                .Where(New TField("IR", "Usuario_Crea"), OperadoresFiltros.Igual, New TField("SU", "Usuario_Id"))
            End With

            Dim joinSucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
            With joinSucursal
                .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("IR", "Suc_Id_Origen"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            End With
            Dim joinSucursalAux As New TJoin(TTipoJoin.Inner, "Sucursal", "SAux", True)
            With joinSucursalAux
                .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("SAux", "Emp_Id"))
                .Where(New TField("IR", "Suc_Id_Destino"), OperadoresFiltros.Igual, New TField("SAux", "Suc_Id"))
            End With
            ' This is the only left join, so lines not yet solved still appear; the TIsNull
            ' columns below turn the missing solving user into 0 and an empty name.
            Dim joinSeg_UsuarioAux As New TJoin(TTipoJoin.Left, "Seg_Usuario", "SUAux", True)
            With joinSeg_UsuarioAux
                .Where(New TField("IR", "Usuario_Soluciona"), OperadoresFiltros.Igual, New TField("SUAux", "Usuario_Id"))
            End With

            Dim joinBodega As New TJoin(TTipoJoin.Inner, "Bodega", "B", True)
            With joinBodega
                .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("IR", "Suc_Id_Origen"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("IR", "Bodega_Id_Origen"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            End With
            Dim joinBodegaAux As New TJoin(TTipoJoin.Inner, "Bodega", "BAux", True)
            With joinBodegaAux
                .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("BAux", "Emp_Id"))
                .Where(New TField("IR", "Suc_Id_Destino"), OperadoresFiltros.Igual, New TField("BAux", "Suc_Id"))
                .Where(New TField("IR", "Bodega_Id_Destino"), OperadoresFiltros.Igual, New TField("BAux", "Bodega_Id"))
            End With

            Dim joinMotivo As New TJoin(TTipoJoin.Inner, "Motivo_Reclamo", "M", True)
            With joinMotivo
                .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
                .Where(New TField("IR", "Motivo_Id"), OperadoresFiltros.Igual, New TField("M", "Motivo_Id"))
            End With


            Dim query As New TQuery(_Transaccion.Conexion)
            'Column
            query.Selected(New TField("IR", "Emp_Id"))
            query.Selected(New TField("IR", "No_Reclamo"))
            query.Selected(New TField("IR", "Detalle_Id"))
            query.Selected(New TField("IR", "Fecha"))
            query.Selected(New TField("IR", "Usuario_Crea"))
            query.Selected(New TField("SU", "Usuario_Nombre"))



            query.Selected(New TField("IR", "Suc_Id_Origen"))
            query.Selected(New TField("S", "Suc_Nombre"))
            query.Selected(New TField("IR", "Suc_Id_Destino"))
            ' Sucursal is joined twice, so the destination name needs its own alias to avoid a
            ' duplicate column name; the warehouse columns use the same pattern.
            query.Selected(New TField("SAux", "Suc_Nombre", "Suc_Nombre_Destino"))
            query.Selected(New TField("IR", "No_Documento"))
            query.Selected(New TField("IR", "Tipo"))
            query.Selected(caseEstado)

            ' The column named Articulo_Id carries the article's main code for display; the stored
            ' article id comes back separately as Articulo_Id_Original.
            query.Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            query.Selected(New TField("A", "Articulo_Nombre"))
            query.Selected(New TField("IR", "Cantidad_Enviada"))
            query.Selected(New TField("IR", "Cantidad_Recibida"))
            query.Selected(New TField("IR", "Cantidad_Reclamo"))

            query.Selected(New TField("IR", "Costo_Unitario"))
            query.Selected(New TAbs(expOpCosto, "Costo_Total"))
            query.Selected(New TField("IR", "Precio_Unitario"))
            query.Selected(New TAbs(expOpPrecio, "Precio_Total"))

            ' Combines the motive id with the motive description into one column named Motivo,
            ' passing "-" as the separator argument.
            query.Selected(New TConcat("IR", "Motivo_Id", "M", "Motivo_Descripcion", "Motivo", "-"))
            query.Selected(New TField("IR", "Fecha_Vencimiento"))
            query.Selected(New TField("IR", "Observaciones"))
            query.Selected(caseSolucion)
            query.Selected(New TField("IR", "Fecha_Solucion"))

            query.Selected(New TIsNull(New TField("IR", "Usuario_Soluciona"), New TValue(0), "Usuario_Soluciona"))
            query.Selected(New TIsNull(New TField("SUAux", "Usuario_Nombre"), New TValue(""), "Usuario_Soluciona_Nombre"))
            query.Selected(New TField("IR", "Comentarios"))
            ' Raw SQL expression giving the absolute number of hours between now and
            ' Fecha_Aplicacion, returned as Diferencia.
            query.Selected(New TField("", "Abs(DateDiff(hh, GetDate(), IR.Fecha_Aplicacion))", "Diferencia"))

            query.Selected(New TField("A", "Articulo_Id", "Articulo_Id_Original"))
            query.Selected(New TField("IR", "Bodega_Id_Origen"))
            query.Selected(New TField("B", "Bodega_Nombre"))
            query.Selected(New TField("IR", "Bodega_Id_Destino"))
            query.Selected(New TField("BAux", "Bodega_Nombre", "Bodega_Nombre_Destino"))
            query.Selected(New TField("IR", "Fecha_Aplicacion"))

            ' Returned under the alias Condicion_dano, so readers of the result must use that
            ' name, not the table column name.
            query.Selected(New TField("IR", "Condicion_Danio", "Condicion_dano"))
            query.Selected(New TField("IR", "Pedido_Id"))
            query.Selected(New TField("M", "Motivo_Aplica_Condicion_Danado", "Aplica_Condicion_Danado"))
            query.Selected(New TField("M", "Motivo_Aplica_Fecha_Vencimiento", "Aplica_Fecha_Vencimiento"))

            'From
            query.From(New TFrom("Inv_Reclamo", "IR", True))
            query.From(joinArticulo)
            query.From(joinSeg_Usuario)
            query.From(joinSucursal)
            query.From(joinSucursalAux)
            query.From(joinSeg_UsuarioAux)
            query.From(joinBodega)
            query.From(joinBodegaAux)
            query.From(joinMotivo)

            'Where
            query.Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            ' A zero or negative Id lists every claim in the range instead of a single claim.
            If pParam.Id > 0 Then
                query.Where(New TField("IR", "No_Reclamo"), OperadoresFiltros.Igual, New TValue(pParam.Id))
            End If
            ' An origin branch takes precedence; the destination filter is used only when no
            ' origin branch is given, so setting both filters by origin alone.
            If pParam.Sucursal > 0 Then
                query.Where(New TField("IR", "Suc_Id_Origen"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            Else
                'Porque Sucursal Destino es una forma de ver los datos desde la sucursal y tiene mas de una con las que se envian los datos.
                If pParam.Sucursal_Destino > 0 Then
                    query.Where(New TField("IR", "Suc_Id_Destino"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal_Destino))
                End If
            End If

            query.Where(New TField("IR", "Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            ' Adding one day and using "less than" includes the whole last day: for FechaHasta D,
            ' a line stamped D at 23:59 passes, while one stamped D+1 at 00:00 does not.
            query.Where(New TField("IR", "Fecha"), OperadoresFiltros.Menor, New TValue(pParam.FechaHasta.AddDays(1)))
            ' Any value other than "TO" is passed as a string set to an IN filter on the state
            ' code.
            If pParam.Estado <> "TO" Then
                query.Where(New TField("IR", "Estado"), OperadoresFiltros.En, New TConjuntoString(pParam.Estado))
            Else
                ' With "TO" chosen and a destination branch given, the list is limited to the
                ' applied and resolved codes AP and RE; otherwise "TO" adds no state filter.
                If pParam.Sucursal_Destino > 0 Then
                    query.Where(New TField("IR", "Estado"), OperadoresFiltros.En, New TConjuntoString("AP','RE"))
                End If
            End If


            ' Free-text search matches against the article id, name and main code concatenated
            ' into one string, so a fragment of any of the three can match.
            If Not String.IsNullOrEmpty(pParam.Articulo) Then query.Where(New TField("", "IR.Articulo_Id + A.Articulo_Nombre + A.Articulo_Codigo_Principal"), OperadoresFiltros.Parecido, New TConjunto(pParam.Articulo))

            If query.Open Then
                ' An empty result still returns True; callers detect it through _Eof, not through
                ' the return value.
                _Eof = query.RowCount <= 0
                Clear()
                _Data.Tables.Add(query.Data)
                _MsgError = String.Empty
                ' The buffer is reset after listing, because the rows now live in _Data and not in
                ' _Cols.
                _Cols.Initialize()
                Return True
            Else
                ' The "List: " prefix is added to the database message before the shared Catch
                ' logs it.
                Throw New Exception("List: " & query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the Inv_Reclamos_Aplicar stored procedure and returns the value in the "Reclamo" column
    ''' of its first result row, or -1 if anything fails.
    ''' </summary>
    Public Function Insert_Masivo(ByVal pParam As ParamFilter) As Integer
        Dim Traslado_Elaborado As Integer
        Dim _Abierto As Boolean = False

        Try
            Dim Procedimiento As New TStoreProcedure(_Transaccion.Conexion)
            With Procedimiento
                .ResultData = True
                .SpName = "Inv_Reclamos_Aplicar"
                ' Parameters are added without names, so this order of company, branch, warehouse,
                ' id, destination branch, element type and user must match the procedure's
                ' parameter order.
                .Param(New TValue(pParam.Empresa), TTipoParamSP.INPUT)
                .Param(New TValue(pParam.Sucursal), TTipoParamSP.INPUT)
                .Param(New TValue(pParam.Bodega), TTipoParamSP.INPUT)
                .Param(New TValue(pParam.Id), TTipoParamSP.INPUT)
                .Param(New TValue(pParam.Sucursal_Destino), TTipoParamSP.INPUT)
                .Param(New TValue(pParam.TipoElemento), TTipoParamSP.INPUT)
                .Param(New TValue(pParam.Usuario), TTipoParamSP.INPUT)
                If Not .Execute() Then Throw New Exception("Insert_Masivo: " & .MSG_Error)
                .Data.TableName = "Reclamo"
                ' If the procedure returns no rows, Rows(0) throws; the Catch then turns that into
                ' a -1 result like any other failure.
                Traslado_Elaborado = .Data.Rows(0)("Reclamo")
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Traslado_Elaborado = -1
        End Try

        Return Traslado_Elaborado
    End Function

#Region " Guardar y Aplicar "

    'Guardar los reclamos
    Public Function Guardar_Reclamos(ByVal pDtReclamos As DataSet) As Boolean
        ' Saves edited fields for each claim line in the first table of the DataSet, issuing one
        ' UPDATE per row keyed on company, claim, detail and article; the first failing row stops
        ' the loop and returns False.
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)
            Dim ReclamoRow As DataRow = Nothing

            ' Each row must have the columns Motivo_Id, Solucion, Vencimiento, Observaciones,
            ' Comentarios, Condicion_Danio and the four key columns; a missing column throws and
            ' is caught as a failure.
            For Each ReclamoRow In pDtReclamos.Tables(0).Rows
                With Update
                    ' One TUpdate is reused for every row, so Clear is needed to drop the previous
                    ' row's values and filters, which would otherwise build up.
                    .Clear()
                    .Table = "Inv_Reclamo"
                    .SetValue("Motivo_Id", New TValue(ReclamoRow("Motivo_Id")))
                    .SetValue("Solucion", New TValue(ReclamoRow("Solucion")))
                    ' The DataRow column is named Vencimiento, but it is written to the table's
                    ' Fecha_Vencimiento.
                    .SetValue("Fecha_Vencimiento", New TValue(ReclamoRow("Vencimiento")))
                    ' Free text is stored in upper case; a DBNull cell becomes an empty string
                    ' through ToString.
                    .SetValue("Observaciones", New TValue(ReclamoRow("Observaciones").ToString.ToUpper))
                    .SetValue("Comentarios", New TValue(ReclamoRow("Comentarios").ToString.ToUpper))
                    .SetValue("Condicion_Danio", New TValue(ReclamoRow("Condicion_Danio").ToString.ToUpper))

                    ' The last-update stamp uses the server's GetDate() expression for every saved
                    ' row.
                    .SetValue("Fecha_Ult_Actualizacion", New TField("", "GetDate()"))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Emp_Id")))
                    .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(ReclamoRow("No_Reclamo")))
                    .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Detalle_Id")))
                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Articulo_Id")))
                    If Not .Execute() Then Throw New Exception("Guardar_Reclamos: " & .MSG_Error)
                End With
            Next

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    'Aplicar o resuelve para las reclamaciones
    Public Function Aplicar_Reclamos(ByVal pDtReclamos As DataSet, ByVal pEsSucursalOrigen As Boolean) As Boolean
        ' Applies or resolves claim lines inside one transaction, so either every row's update is
        ' committed or, on any error, all are rolled back. The origin side annuls or applies each
        ' line depending on its motive; the destination side resolves lines whose solution is no
        ' longer pending.
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Update As New TUpdate(_Transaccion.Conexion)
            Dim ReclamoRow As DataRow = Nothing
            Dim aplicaCondDanado As Boolean = False

            ' The transaction wraps all motive look-ups and updates for the whole DataSet; Commit
            ' happens only after the last row succeeds.
            _Transaccion.BeginTransaction()
            If pEsSucursalOrigen Then
                For Each ReclamoRow In pDtReclamos.Tables(0).Rows
                    ' Reset per row, so one row's motive result does not carry over to the next
                    ' row.
                    aplicaCondDanado = False
                    With Query
                        ' Clear drops the previous row's select, from and where parts before the
                        ' same TQuery is reused.
                        .Clear()
                        .Selected(New TField("A", "Motivo_AplicaEn"))
                        .From(New TFrom("Motivo_Reclamo", "A", True))
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Emp_Id")))
                        .Where(New TField("Motivo_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Motivo_Id")))
                        If .Open Then
                            If .RowCount > 0 Then
                                ' When the motive's Motivo_AplicaEn is 2, the line is annulled.
                                ' Any other value, or a motive id with no row in Motivo_Reclamo,
                                ' leads to the apply branch.
                                If .Data.Rows(0)("Motivo_AplicaEn") = 2 Then
                                    aplicaCondDanado = True
                                End If
                            End If
                        Else
                            Throw New Exception(.MSG_Error)
                        End If

                    End With

                    If aplicaCondDanado Then
                        'Anular
                        With Update
                            .Clear()
                            .Table = "Inv_Reclamo"

                            ' The annul path sets state AN and records Usuario_Anula and the
                            ' server time; it does not write Condicion_Danio, unlike the apply
                            ' path.
                            .SetValue("Estado", New TValue("AN"))
                            .SetValue("Motivo_Id", New TValue(ReclamoRow("Motivo_Id")))
                            .SetValue("Fecha_Vencimiento", New TValue(ReclamoRow("Vencimiento")))
                            .SetValue("Observaciones", New TValue(ReclamoRow("Observaciones").ToString.ToUpper))
                            .SetValue("Usuario_Anula", New TValue(ReclamoRow("Usuario_Anula")))
                            .SetValue("Fecha_Anulacion", New TField("", "GetDate()"))

                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Emp_Id")))
                            .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(ReclamoRow("No_Reclamo")))
                            .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Detalle_Id")))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Articulo_Id")))
                            If Not .Execute() Then Throw New Exception("Aplicar_Reclamos: " & .MSG_Error)
                        End With
                    Else
                        'aplicar
                        With Update
                            .Clear()
                            .Table = "Inv_Reclamo"

                            ' The apply path sets state AP and stamps Fecha_Aplicacion, which List
                            ' later uses for its Diferencia hours column.
                            .SetValue("Estado", New TValue("AP"))
                            .SetValue("Motivo_Id", New TValue(ReclamoRow("Motivo_Id")))
                            .SetValue("Fecha_Vencimiento", New TValue(ReclamoRow("Vencimiento")))
                            .SetValue("Observaciones", New TValue(ReclamoRow("Observaciones").ToString.ToUpper))
                            .SetValue("Condicion_Danio", New TValue(ReclamoRow("Condicion_Danio").ToString.ToUpper))
                            .SetValue("Usuario_Aplica", New TValue(ReclamoRow("Usuario_Aplica")))
                            .SetValue("Fecha_Aplicacion", New TField("", "GetDate()"))

                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Emp_Id")))
                            .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(ReclamoRow("No_Reclamo")))
                            .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Detalle_Id")))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Articulo_Id")))
                            If Not .Execute() Then Throw New Exception("Aplicar_Reclamos: " & .MSG_Error)
                        End With
                    End If
                Next
            Else
                ' The destination branch never annuls or applies; it only resolves lines, and each
                ' row here must carry Solucion, Usuario_Soluciona and Comentarios.
                For Each ReclamoRow In pDtReclamos.Tables(0).Rows
                    'resolver
                    If ReclamoRow("Solucion").ToString <> "Pendiente" Then
                        With Update
                            .Clear()
                            .Table = "Inv_Reclamo"

                            .SetValue("Estado", New TValue("RE"))
                            .SetValue("Solucion", New TValue(ReclamoRow("Solucion")))
                            .SetValue("Fecha_Solucion", New TField("", "GetDate()"))
                            .SetValue("Usuario_Soluciona", New TValue(ReclamoRow("Usuario_Soluciona")))
                            .SetValue("Comentarios", New TValue(ReclamoRow("Comentarios").ToString.ToUpper))

                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Emp_Id")))
                            .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(ReclamoRow("No_Reclamo")))
                            .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Detalle_Id")))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(ReclamoRow("Articulo_Id")))
                            If Not .Execute() Then Throw New Exception("Aplicar_Reclamos: " & .MSG_Error)
                        End With
                    End If
                Next
            End If

            ' Reached only when every row's query and update succeeded.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Any failure, including a missing DataRow column, rolls back all updates made so far
            ' in this call.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Aplicar_Reclamos")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Splits one saved claim line into two: the line selected by the company, claim and detail in
    ''' _Cols loses the quantity in _Cols.Cantidad_Reclamo, and a copy of the line with a new detail
    ''' number receives that quantity.
    ''' </summary>
    Public Function Dividir() As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            With query
                .Selected(New TField("Estado"))
                .Selected(New TField("Cantidad_Reclamo"))
                .From(New TFrom("Inv_Reclamo", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(_Cols.Reclamo_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Only lines still in the saved state "GU" may be split; the check runs
                        ' before any change is made.
                        If .Data.Rows(0)("Estado") <> "GU" Then
                            _MsgError = "El proceso de dividir solo se puede realizar en estado Guardado"
                            Return False
                        End If
                        ' The line's quantity must be greater than 1 in absolute value, so that
                        ' both parts can hold a non-zero amount; -1, 0 and 1 are rejected.
                        If Math.Abs(.Data.Rows(0)("Cantidad_Reclamo")) <= 1 Then
                            _MsgError = "La cantidad del reclamo deber ser mayor a 1"
                            Return False
                        End If


                        ' The amount split off may equal but not exceed the current magnitude.
                        ' Example: a current quantity of -5 and a requested 2 pass, and the sign
                        ' rule below turns the request into -2.
                        If Math.Abs(_Cols.Cantidad_Reclamo) > Math.Abs(.Data.Rows(0)("Cantidad_Reclamo")) Then
                            _MsgError = "La cantidad nueva del reclamo no puede superar la cantidad actual"
                            Return False
                        End If
                        ' The split amount takes the sign of the original line.
                        _Cols.Cantidad_Reclamo = Math.Sign(CDec(.Data.Rows(0)("Cantidad_Reclamo"))) * Math.Abs(_Cols.Cantidad_Reclamo)
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' Continuing the example: the original line becomes -5 - (-2) = -3 and the new line
            ' gets -2, so the total for the claim stays at -5.
            Dim Update As New TUpdate(_Transaccion.Conexion)
            Dim Insert As New TInsert(_Transaccion.Conexion)

            ' The new detail number is the highest Detalle_Id for this claim plus one, taken
            ' before the update and insert run.
            Dim Detalle_Id As Long = GetNext_Detalle()

            With Update
                ' The subtraction is done in SQL against the stored value, so it uses the current
                ' database quantity and not a value read earlier.
                .Table = "Inv_Reclamo"

                ' Columas Que Modifican
                .SetValue("Cantidad_Reclamo", New TExpOperation(New TField("Cantidad_Reclamo"), OperacionExp.Resta, New TValue(_Cols.Cantidad_Reclamo)))
                ' The original line is flagged as split; the new line below is flagged the same
                ' way.
                .SetValue("Dividido", New TValue(True))

                'Filtros
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(_Cols.Reclamo_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

                If Not .Execute() Then Throw New Exception(.MSG_Error)
            End With

            ' Builds an insert that takes its values from a select: the TField column references
            ' are read from the source row chosen by the From and Where clauses below.
            With Insert


                .Table = "Inv_Reclamo"
                .Into("Emp_Id", New TField("Emp_Id"))
                .Into("No_Reclamo", New TField("No_Reclamo"))
                .Into("Detalle_Id", New TValue(Detalle_Id))
                .Into("Fecha", New TField("getdate()"))
                ' The creator and quantity come from _Cols, while the new detail number is the one
                ' computed above; every other column is copied from the source line.
                .Into("Usuario_Crea", New TValue(_Cols.Usuario_Crea))
                .Into("Estado", New TField("Estado"))
                .Into("Suc_Id_Origen", New TField("Suc_Id_Origen"))
                .Into("Suc_Id_Destino", New TField("Suc_Id_Destino"))
                .Into("Tipo", New TField("Tipo"))
                .Into("No_Documento", New TField("No_Documento"))
                .Into("Articulo_Id", New TField("Articulo_Id"))
                .Into("Costo_Unitario", New TField("Costo_Unitario"))
                .Into("Precio_Unitario", New TField("Precio_Unitario"))
                .Into("Cantidad_Enviada", New TField("Cantidad_Enviada"))
                .Into("Cantidad_Recibida", New TField("Cantidad_Recibida"))
                .Into("Cantidad_Reclamo", New TValue(_Cols.Cantidad_Reclamo))
                .Into("Motivo_Id", New TField("Motivo_Id"))
                .Into("Fecha_Vencimiento", New TField("Fecha_Vencimiento"))
                .Into("Observaciones", New TField("Observaciones"))
                .Into("Solucion", New TField("Solucion"))
                .Into("Fecha_Solucion", New TField("Fecha_Solucion"))
                .Into("Usuario_Soluciona", New TField("Usuario_Soluciona"))
                .Into("Comentarios", New TField("Comentarios"))
                .Into("Condicion_Danio", New TField("Condicion_Danio"))
                .Into("Bodega_Id_Origen", New TField("Bodega_Id_Origen"))
                .Into("Bodega_Id_Destino", New TField("Bodega_Id_Destino"))
                .Into("Dividido", New TValue(True))
                .Into("Pedido_Id", New TField("Pedido_Id"))

                ' The source is the same three-part key that was just updated, so the copy carries
                ' the line's other columns as they are after that update.
                .From(New TFrom("Inv_Reclamo", True))
                'Filtros
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(_Cols.Reclamo_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

                If Not .Execute() Then Throw New Exception(.MSG_Error)
            End With

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Dividir")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#Region " Funciones privadas "

    ''' <summary>
    ''' Called by ListKey after it has added a non-empty result. It resets the buffer, takes
    ''' Detalle_Id from the first row and sets every other column to a fixed default, not to the
    ''' row's values.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' se limpia el objeto
        _Cols.Initialize()
        Dim RowAux As DataRow

        ' Assumes table 0 exists and has at least one row; ListKey guarantees this by checking
        ' RowCount first.
        RowAux = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = 0
        _Cols.Reclamo_Id = 0
        ' Detalle_Id is the only column ListKey selects, so it is the only value taken from the
        ' row.
        _Cols.Detalle_Id = CInt(RowAux("Detalle_Id"))
        ' Dates default to 1900-01-01 and not to Nothing, so the date fields always hold a
        ' concrete value after loading.
        _Cols.Fecha = CDate("1900-01-01")
        _Cols.Usuario_Crea = 0
        _Cols.Estado = String.Empty
        _Cols.Suc_Id_Origen = 0
        _Cols.Suc_Id_Destino = 0
        _Cols.Tipo = String.Empty
        _Cols.No_Documento = 0
        _Cols.Articulo_Id = String.Empty
        _Cols.Costo_Unitario = 0
        _Cols.Precio_Unitario = 0
        _Cols.Cantidad_Enviada = 0
        _Cols.Cantidad_Recibida = 0
        _Cols.Cantidad_Reclamo = 0
        _Cols.Motivo_Id = 0
        _Cols.Fecha_Vencimiento = CDate("1900-01-01")
        _Cols.Observaciones = String.Empty
        _Cols.Solucion = String.Empty
        _Cols.Fecha_Solucion = CDate("1900-01-01")
        _Cols.Usuario_Soluciona = 0
        _Cols.Comentarios = CStr(0)
        _Cols.Condicion_Danio = String.Empty
        RowAux = Nothing
    End Sub

    ''' <summary>
    ''' Next claim number for the company is max+1. It returns 1 when the company has none.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Numbering is per company only, and a query failure throws, which Insert's Catch reports
        ' as a failed insert.
        Dim Maximo As New TQuery(_Transaccion.Conexion)
        With Maximo
            .Selected(New TMax(New TField("A", "No_Reclamo"), "Maximo"))
            .From(New TFrom("Inv_Reclamo", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0)("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Gives the next detail number within the claim set in _Cols, as max+1 or 1 for a claim with
    ''' no lines. Unlike GetNext_Detalle, it also returns 1 when the query fails instead of
    ''' throwing.
    ''' </summary>
    Protected Function GetNext_IdentityDetalle() As Long
        Dim Maximo As New TQuery(_Transaccion.Conexion)
        With Maximo
            .Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
            .From(New TFrom("Inv_Reclamo", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(_Cols.Reclamo_Id))
            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0)("Maximo") + 1
                End If
            Else
                Return 1
            End If
        End With
    End Function

    'Obtiene el ultimo detalle id de un reclamo
    Private Function GetNext_Detalle() As Long
        ' Used by Insert and Dividir to number a new line within an existing claim; it needs
        ' Emp_Id and Reclamo_Id set in _Cols and throws if the query fails.
        Dim Maximo As New TQuery(_Transaccion.Conexion)
        With Maximo
            .Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
            .From(New TFrom("Inv_Reclamo", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("No_Reclamo"), OperadoresFiltros.Igual, New TValue(_Cols.Reclamo_Id))
            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    ' Example: a claim whose lines have detail numbers 1, 2 and 5 gets 6 next; any
                    ' gaps are not reused.
                    Return .Data.Rows(0)("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

#End Region

End Class
