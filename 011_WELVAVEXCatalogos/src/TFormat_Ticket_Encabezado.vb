' Keeps ticket print formats in two tables: one header row per format in
' Pv_Format_Ticket_Encabezado, holding the show and hide flags, and any number of detail rows in
' Pv_Format_Ticket_Detalle keyed by the same Formato_Id. The record in _Cols is the shared state.
' Insert and Modify write it out. ListKey fills it back, first the header through Record_Load and
' then the detail rows through Carga_Detalle, which stores the detail DataSet in _Cols.Detalle.
' InsertaDetalle deletes a format's detail rows before writing those from the first table of the
' given DataSet, so every save replaces the whole detail set. Failures come back as False or
' Nothing, are logged through Save_Msg and leave their text in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TFormat_Ticket_Encabezado
    Inherits TManagerTable
    ''' <summary>
    ''' This is the record that the methods below read and write. Modify, Remove and ListKey select
    ''' by its Formato_Id, so the caller sets that field through Col first. Insert overwrites the
    ''' field with a freshly computed number.
    ''' </summary>
    Dim _Cols As New TRegFormat_Ticket_Encabezado

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegFormat_Ticket_Encabezado
        Set(ByVal value As TRegFormat_Ticket_Encabezado)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    ''' <summary>
    ''' Saves _Cols as a new format in three steps: it takes the next id, writes the header row,
    ''' then writes the detail rows. It returns True only when every step succeeds.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim RG As New TInsert(_Transaccion.Conexion)
            ' The new id is stored in _Cols before anything is written, so _Cols.Formato_Id holds
            ' it even after a failure, and the rollback through Remove below deletes by that
            ' number. If GetNext_Identity throws, the Catch turns the exception into False.
            _Cols.Formato_Id = GetNext_Identity()
            RG.Table = "Pv_Format_Ticket_Encabezado"
            RG.Into("Formato_Id", _Cols.Formato_Id)
            RG.Into("Formato_Nombre", _Cols.Formato_Nombre)
            RG.Into("Formato_Mostrar_SubTotal", _Cols.Formato_Mostrar_SubTotal)
            RG.Into("Formato_Mostrar_Impuesto", _Cols.Formato_Mostrar_Impuesto)
            RG.Into("Formato_Mostrar_Descuento", _Cols.Formato_Mostrar_Descuento)
            RG.Into("Formato_Mostrar_Gasto", _Cols.Formato_Mostrar_Gasto)
            RG.Into("Formato_Mostrar_Redondeo", _Cols.Formato_Mostrar_Redondeo)
            RG.Into("Formato_Mostrar_Servicios", _Cols.Formato_Mostrar_Servicios)
            ' The column names differ from the property names here and on the next line. Modify
            ' and Record_Load use the same pairing, so rename them together.
            RG.Into("Formato_Desc_Imp_Post_Total", _Cols.Formato_Mostrar_Desc_Imp_Posterior_Total)
            RG.Into("Formato_Mostrar_Datos_Cliente", _Cols.Formato_Imprimir_Tel_Dir_Cliente)
            RG.Into("Formato_Mostrar_Peso_Articulo", _Cols.Formato_Mostrar_Peso_Articulo)
            ' Now is taken from the clock of the machine running this code, not from the database
            ' server.
            RG.Into("Fec_Actualizacion", Now)
            ' The header row is written before the detail lines, and a False from InsertaDetalle
            ' removes that header row and any lines written for it.
            If RG.Execute Then
                If InsertaDetalle(_Cols.Detalle, _Cols.Formato_Id) Then
                    Return True
                Else
                    ' Remove may write its own text to _MsgError, so the detail error is kept and
                    ' restored. The caller then sees why the insert failed rather than the result
                    ' of the cleanup.
                    Dim MsgDetalle As String = _MsgError
                    Remove()
                    _MsgError = MsgDetalle
                    Return False
                End If
            Else
                Save_Msg(Me, RG.MSG_Error)
                _MsgError = RG.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces every detail row of pFormato_Id by deleting them all and then inserting one row for
    ''' each row of pDt.Tables(0). It stops with False at the first failed insert, and rows already
    ''' deleted or written stay as they are.
    ''' </summary>
    Public Function InsertaDetalle(ByVal pDt As DataSet, ByVal pFormato_Id As Integer) As Boolean
        Try
            Dim Fila As DataRow
            Dim TFormat_Ticket As New TFormat_Ticket_Encabezado(_Transaccion.Conexion)
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "PV_Format_Ticket_Detalle"
            Del.Where(New TField("Formato_Id"), , New TValue(pFormato_Id))
            If Del.Execute Then
                TFormat_Ticket.Col = New TRegFormat_Ticket_Encabezado
                Dim Ins As New TInsert(_Transaccion.Conexion)
                ' A Nothing pDt is read as an empty table, so the call only deletes. A DataSet
                ' with no tables makes Tables(0) throw, which the Catch turns into False. Example:
                ' three rows in Tables(0) give one delete followed by three inserts.
                For Each Fila In If(pDt Is Nothing, New DataTable, pDt.Tables(0)).Rows
                    ' The same TInsert object serves every row, which is why Clear is called
                    ' before each one.
                    Ins.Clear()
                    Ins.Table = "Pv_Format_Ticket_Detalle"
                    ' The id comes from _Cols rather than from pFormato_Id. Both callers pass
                    ' _Cols.Formato_Id, so the deleted rows and the inserted rows share one id.
                    Ins.Into("Formato_Id", New TValue(_Cols.Formato_Id))
                    ' Each source row must carry all thirteen columns read here, as the rows
                    ' loaded by Carga_Detalle do. A missing column makes the DataRow indexer
                    ' throw, which ends the loop with False.
                    Ins.Into("Formato_Parte", New TValue(Fila("Formato_Parte")))
                    Ins.Into("Formato_Linea", New TValue(Fila("Formato_Linea")))
                    Ins.Into("Formato_Nombre", New TValue(Fila("Formato_Nombre")))
                    Ins.Into("Formato_Codigo", New TValue(Fila("Formato_Codigo")))
                    Ins.Into("Formato_Formato", New TValue(Fila("Formato_Formato")))
                    Ins.Into("Formato_Alineado", New TValue(Fila("Formato_Alineado")))
                    Ins.Into("Formato_Largo", New TValue(Fila("Formato_Largo")))
                    Ins.Into("Formato_Inicio", New TValue(Fila("Formato_Inicio")))
                    Ins.Into("Formato_Minimo", New TValue(Fila("Formato_Minimo")))
                    Ins.Into("Formato_Final", New TValue(Fila("Formato_Final")))
                    Ins.Into("Formato_Maximo", New TValue(Fila("Formato_Maximo")))
                    Ins.Into("Formato_Encabezado", New TValue(Fila("Formato_Encabezado")))

                    Ins.Into("Formato_Evaluar", New TValue(Fila("Formato_Evaluar")))


                    If Not Ins.Execute Then
                        Save_Msg(Me, Ins.MSG_Error, "InsertaDetalle")
                        _MsgError = Ins.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                Save_Msg(Me, Del.MSG_Error, "SalvarArticuloXGasto")
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the header row that matches _Cols.Formato_Id and then rewrites its details from
    ''' _Cols.Detalle. A Nothing Detalle therefore leaves the format with no detail rows. Formato_Id
    ''' itself is never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim RG As New TUpdate(_Transaccion.Conexion)
            RG.Table = "Pv_Format_Ticket_Encabezado"
            RG.SetValue("Formato_Nombre", New TValue(_Cols.Formato_Nombre))
            RG.SetValue("Formato_Mostrar_SubTotal", New TValue(_Cols.Formato_Mostrar_SubTotal))
            RG.SetValue("Formato_Mostrar_Impuesto", New TValue(_Cols.Formato_Mostrar_Impuesto))
            RG.SetValue("Formato_Mostrar_Descuento", New TValue(_Cols.Formato_Mostrar_Descuento))
            RG.SetValue("Formato_Mostrar_Gasto", New TValue(_Cols.Formato_Mostrar_Gasto))
            RG.SetValue("Formato_Mostrar_Redondeo", New TValue(_Cols.Formato_Mostrar_Redondeo))
            RG.SetValue("Formato_Mostrar_Servicios", New TValue(_Cols.Formato_Mostrar_Servicios))
            RG.SetValue("Formato_Desc_Imp_Post_Total", New TValue(_Cols.Formato_Mostrar_Desc_Imp_Posterior_Total))
            RG.SetValue("Formato_Mostrar_Datos_Cliente", New TValue(_Cols.Formato_Imprimir_Tel_Dir_Cliente))
            RG.SetValue("Formato_Mostrar_Peso_Articulo", New TValue(_Cols.Formato_Mostrar_Peso_Articulo))
            RG.SetValue("Fec_Actualizacion", New TValue(Now))
            RG.Where(New TField("Formato_Id"), , New TValue(_Cols.Formato_Id))
            If RG.Execute Then
                ' If the detail rewrite fails, False is returned, but the header update has
                ' already run and, unlike in Insert, nothing undoes it here.
                Return InsertaDetalle(_Cols.Detalle, _Cols.Formato_Id)
            Else
                Save_Msg(Me, RG.MSG_Error, "Modify")
                _MsgError = RG.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the details before the header, both by _Cols.Formato_Id. If the detail delete fails,
    ''' the header row is left untouched. Insert also calls this to undo a format it has only partly
    ''' written.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim RG As New TDelete(_Transaccion.Conexion)
            RG.Table = "Pv_Format_Ticket_Detalle"
            RG.Where(New TField("Formato_Id"), , New TValue(_Cols.Formato_Id))
            If RG.Execute Then
                ' The same TDelete object is pointed at the header table and given the Formato_Id
                ' condition again for the second statement.
                RG.Table = "Pv_Format_Ticket_Encabezado"
                RG.Where(New TField("Formato_Id"), , New TValue(_Cols.Formato_Id))

                If RG.Execute Then
                    Return True
                Else
                    Save_Msg(Me, RG.MSG_Error, "Remove")
                    _MsgError = RG.MSG_Error
                    Return False
                End If
            Else
                Save_Msg(Me, RG.MSG_Error, "Remove")
                _MsgError = RG.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one format by _Cols.Formato_Id, which the caller must set beforehand. When no header
    ''' row matches, _Cols is reset with Initialize and False is returned, with "No hay datos" in
    ''' _MsgError.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim RG As New TQuery(_Transaccion.Conexion)
            RG.Selected(New TField("A", "Formato_Id"))
            RG.Selected(New TField("A", "Formato_Nombre"))
            RG.Selected(New TField("A", "Formato_Mostrar_SubTotal"))
            RG.Selected(New TField("A", "Formato_Mostrar_Impuesto"))
            RG.Selected(New TField("A", "Formato_Mostrar_Descuento"))
            RG.Selected(New TField("A", "Formato_Mostrar_Gasto"))
            RG.Selected(New TField("A", "Formato_Mostrar_Redondeo"))
            RG.Selected(New TField("A", "Formato_Mostrar_Servicios"))
            RG.Selected(New TField("A", "Formato_Desc_Imp_Post_Total"))
            RG.Selected(New TField("A", "Formato_Mostrar_Datos_Cliente"))
            RG.Selected(New TField("A", "Formato_Mostrar_Peso_Articulo"))
            RG.From(New TFrom("Pv_Format_Ticket_Encabezado", "A", True))
            RG.Where("Formato_Id", , _Cols.Formato_Id)
            If RG.Open() Then
                If RG.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(RG.Data)
                    ' Record_Load must run here, before Carga_Detalle calls Clear and adds the
                    ' detail table to _Data, because it reads row 0 of _Data.Tables(0) as the
                    ' header.
                    Record_Load()
                    ' A format with no detail rows still returns True. In that case _Eof is True
                    ' and _Cols.Detalle is Nothing.
                    If Carga_Detalle() Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, RG.MSG_Error, "ListKey")
                _MsgError = RG.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with Nombre and Id columns. Identificador filters by exact id, Nombre filters
    ''' with a Parecido match, and any other TipoFiltro adds no condition, so every format is
    ''' listed. An empty result still returns True, with _Eof set to True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Rg As New TQuery(_Transaccion.Conexion)
            Rg.Selected(New TField("A", "Formato_Nombre", "Nombre"))
            Rg.Selected(New TField("A", "Formato_Id", "Id"))
            Rg.From(New TFrom("Pv_Format_Ticket_Encabezado", "A", True))
            If Param.TipoFiltro = TParam.Identificador Then
                Rg.Where(New TField("A", "Formato_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Rg.Where(New TField("A", "Formato_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If Rg.Open Then
                _Eof = Rg.RowCount <= 0
                Clear()
                _Data.Tables.Add(Rg.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Rg.MSG_Error, "List")
                _MsgError = Rg.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as List but maps each row into a new record that carries only
    ''' Formato_Nombre and Formato_Id, so the other fields keep their defaults. No match gives an
    ''' empty list, while a failed query throws into the Catch and returns Nothing, so callers must
    ''' test for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegFormat_Ticket_Encabezado)
        Try
            Dim RG As New TQuery(_Transaccion.Conexion)
            Dim DatoFin As New List(Of TRegFormat_Ticket_Encabezado)

            RG.Selected(New TField("A", "Formato_Nombre", "Nombre"))
            RG.Selected(New TField("A", "Formato_Id", "Id"))
            RG.From(New TFrom("Pv_Format_Ticket_Encabezado", "A", True))
            If Param.TipoFiltro = TParam.Identificador Then
                RG.Where(New TField("A", "Formato_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                RG.Where(New TField("A", "Formato_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If RG.Open Then
                DatoFin = (From A In RG.Data.Rows Select New TRegFormat_Ticket_Encabezado With {.Formato_Nombre = A("Nombre"), .Formato_Id = A("Id")}).ToList
            Else
                Throw New Exception(RG.MSG_Error)
            End If
            Return DatoFin
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail row for one format and part. It returns Nothing both when no row exists,
    ''' with "No hay datos" in _MsgError, and when the query fails. If several rows match, only the
    ''' first is used.
    ''' </summary>
    Public Function ListParte(ByVal pformatTicket_id As Int32, ByVal pFormato_Parte As String) As TRegFormat_Ticket_Detalle
        Try
            Dim Rg_Detalle As New TRegFormat_Ticket_Detalle
            Dim Rg As New TQuery(_Transaccion.Conexion)
            ' Only nine columns are selected, so Formato_Nombre, Formato_Codigo, Formato_Formato,
            ' Formato_Alineado and Formato_Evaluar keep whatever a new TRegFormat_Ticket_Detalle
            ' holds.
            Rg.Selected(New TField("A", "Formato_Id", "Formato_Id"))
            Rg.Selected(New TField("A", "Formato_Parte", "Formato_Parte"))
            Rg.Selected(New TField("A", "Formato_Linea", "Formato_Linea"))
            Rg.Selected(New TField("A", "Formato_Largo", "Formato_Largo"))
            Rg.Selected(New TField("A", "Formato_Inicio", "Formato_Inicio"))
            Rg.Selected(New TField("A", "Formato_Minimo", "Formato_Minimo"))
            Rg.Selected(New TField("A", "Formato_Final", "Formato_Final"))
            Rg.Selected(New TField("A", "Formato_Maximo", "Formato_Maximo"))
            Rg.Selected(New TField("A", "Formato_Encabezado", "Formato_Encabezado"))
            Rg.From(New TFrom("Pv_Format_Ticket_Detalle", "A", True))
            Rg.Where((New TField("Formato_Id")), , (New TValue(pformatTicket_id)))
            Rg.Where((New TField("Formato_Parte")), , (New TValue(pFormato_Parte)))
            If Rg.Open Then
                _Eof = Rg.RowCount <= 0
                ' Nothing from this query is added to _Data; the result reaches the caller only
                ' through the returned record.
                Clear()
                If _Eof Then
                    _MsgError = "No hay datos"
                    Return Nothing
                End If
                Rg_Detalle.Formato_Id = Rg.Data.Rows(0)("Formato_Id")
                Rg_Detalle.Formato_Parte = Rg.Data.Rows(0)("Formato_Parte")
                Rg_Detalle.Formato_Linea = Rg.Data.Rows(0)("Formato_Linea")
                Rg_Detalle.Formato_Largo = Rg.Data.Rows(0)("Formato_Largo")
                Rg_Detalle.Formato_Inicio = Rg.Data.Rows(0)("Formato_Inicio")
                Rg_Detalle.Formato_Minimo = Rg.Data.Rows(0)("Formato_Minimo")
                Rg_Detalle.Formato_Final = Rg.Data.Rows(0)("Formato_Final")
                Rg_Detalle.Formato_Maximo = Rg.Data.Rows(0)("Formato_Maximo")
                Rg_Detalle.Formato_Encabezado = Rg.Data.Rows(0)("Formato_Encabezado")
                _MsgError = ""
                _Cols.Initialize()
                Return Rg_Detalle
            Else
                Save_Msg(Me, Rg.MSG_Error, "List")
                _MsgError = Rg.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the first header row into _Cols after Initialize. Detalle is not set here;
    ''' Carga_Detalle fills it afterwards.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Formato_Id = .Item("Formato_Id")
            _Cols.Formato_Nombre = .Item("Formato_Nombre")
            _Cols.Formato_Mostrar_SubTotal = .Item("Formato_Mostrar_SubTotal")
            _Cols.Formato_Mostrar_Impuesto = .Item("Formato_Mostrar_Impuesto")
            _Cols.Formato_Mostrar_Descuento = .Item("Formato_Mostrar_Descuento")
            _Cols.Formato_Mostrar_Gasto = .Item("Formato_Mostrar_Gasto")
            _Cols.Formato_Mostrar_Redondeo = .Item("Formato_Mostrar_Redondeo")
            _Cols.Formato_Mostrar_Servicios = .Item("Formato_Mostrar_Servicios")
            _Cols.Formato_Mostrar_Desc_Imp_Posterior_Total = .Item("Formato_Desc_Imp_Post_Total")
            _Cols.Formato_Imprimir_Tel_Dir_Cliente = .Item("Formato_Mostrar_Datos_Cliente")
            _Cols.Formato_Mostrar_Peso_Articulo = .Item("Formato_Mostrar_Peso_Articulo")
        End With
    End Sub
    ''' <summary>
    ''' An empty table (MAX is DBNull) gives 1; a failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim RG As New TQuery(_Transaccion.Conexion)
        RG.Selected(New TMax(New TField("A", "Formato_Id"), "Maximo"))
        RG.From(New TFrom("Pv_Format_Ticket_Encabezado", "A", True))
        If RG.Open Then
            If IsDBNull(RG.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' Example: if the highest Formato_Id is 7, this returns 8. Gaps left by removed
                ' formats below the maximum are not reused, but removing the highest format lets
                ' its number be issued again.
                Return RG.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(RG.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Reads every detail column for _Cols.Formato_Id into _Data and sets _Cols.Detalle to _Data
    ''' itself rather than to a copy. Modify later hands that DataSet to InsertaDetalle, which reads
    ''' its Tables(0). Only a failed query or an exception gives False.
    ''' </summary>
    Private Function Carga_Detalle() As Boolean

        Try
            Dim RG As New TQuery(_Transaccion.Conexion)
            RG.Selected(New TField("A", "Formato_Id"))
            RG.Selected(New TField("A", "Formato_Parte"))
            RG.Selected(New TField("A", "Formato_Linea"))
            RG.Selected(New TField("A", "Formato_Nombre"))
            RG.Selected(New TField("A", "Formato_Codigo"))
            RG.Selected(New TField("A", "Formato_Formato"))
            RG.Selected(New TField("A", "Formato_Alineado"))
            RG.Selected(New TField("A", "Formato_Largo"))
            RG.Selected(New TField("A", "Formato_Inicio"))
            RG.Selected(New TField("A", "Formato_Minimo"))
            RG.Selected(New TField("A", "Formato_Final"))
            RG.Selected(New TField("A", "Formato_Maximo"))
            RG.Selected(New TField("A", "Formato_Encabezado"))
            RG.Selected(New TField("A", "Formato_Evaluar"))


            RG.From(New TFrom("PV_Format_Ticket_Detalle", "A", True))
            RG.Where(New TField("Formato_Id"), , New TValue(_Cols.Formato_Id))
            If RG.Open Then
                If RG.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(RG.Data)
                    ' DataSet is a reference type, so later changes made through _Data also appear
                    ' in _Cols.Detalle.
                    _Cols.Detalle = _Data
                    Return True
                Else
                    Clear()
                    ' With no rows, Detalle becomes Nothing, so a following Modify deletes the
                    ' format's details and writes none.
                    _Cols.Detalle = Nothing
                    _Eof = True
                    Return True
                End If
            Else
                Save_Msg(Me, RG.MSG_Error, "Carga_Detalle")
                _MsgError = RG.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
