' Reads and writes rows of the Articulo_PregFrecuentes table, where each row is keyed by company
' (Emp_Id), article (Articulo_Id) and PregFrec_Id and has a description and a display position
' (PregFrec_Orden). Callers put key values into the shared Col record before calling ListKey,
' Insert_unitario, Subir_Nivel or Bajar_Nivel, and those methods read them back from _Cols. The
' inherited _Data, _Eof and _MsgError fields carry results between calls. List loads a whole
' article's questions into _Data so they can be edited and written back by
' ArticuloPregFrecuentes_Guarda, which deletes and reinserts them. Failures are logged with
' Save_Msg, stored in _MsgError and returned as False or Nothing rather than thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TArticuloPregFrecuentes
    Inherits TManagerTable
    ''' <summary>
    ''' Current record, used both as input (key values) and output. Record_Load overwrites it, and
    ''' ListKey and ListKeyXOrden call Initialize on it when nothing matches.
    ''' </summary>
    Private _Cols As New TRegArticuloPregFrecuentes
#Region "Constructor"
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region
#Region "Propiedades"
    Public Property Col As TRegArticuloPregFrecuentes
        Get
            Return _Cols
        End Get
        Set(value As TRegArticuloPregFrecuentes)
            _Cols = value
        End Set
    End Property
#End Region
#Region "Metodos Generales"
    ''' <summary>
    ''' Takes Emp_Id, Articulo_Id and Descripcion from _Cols and computes the id and position as max
    ''' plus one within the same company and article, so a new question always goes last. For
    ''' example, with positions 1 to 3 present, the new row gets position 4. The generated id and
    ''' position are written to the table but not copied back into _Cols.
    ''' </summary>
    Public Function Insert_unitario() As Boolean
        Try
            ' Each command is built on the inherited transaction's connection, so the two max
            ' queries below and the insert run on that same connection.
            Dim cmd As New TInsert(_Transaccion.Conexion)
            cmd.Table = "Articulo_PregFrecuentes"
            cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ' GetNext_Identity throws if its query fails, and the Catch below turns that into
            ' False with _MsgError set.
            cmd.Into("PregFrec_Id", New TValue(Me.GetNext_Identity()))
            cmd.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            cmd.Into("PregFrec_Descripcion", New TValue(_Cols.Descripcion))
            cmd.Into("PregFrec_Orden", New TValue(Me.GetNext_Orden()))
            ' Uses the client clock (Now), whereas the reorder updates use the database's
            ' Getdate().
            cmd.Into("PregFrec_Fec_Actualizacion", New TValue(Now))

            If cmd.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "Insert")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one question and then renumbers ids using the rows of pDs table 0. Each row's
    ''' PregFrec_Id is changed to its IdNew value, matched on pEmp_Id, the row's own Articulo_Id and
    ''' the old PregFrec_Id, so pDs must contain columns IdNew, PregFrec_Id and Articulo_Id.
    ''' Positions (PregFrec_Orden) are not touched here.
    ''' </summary>
    Public Function Eliminar_Unitario(pEmp_Id As Integer, pArt_id As String, pPreguntaId As Integer, pDs As DataSet) As Boolean
        Try
            Dim cmd As New TDelete(_Transaccion.Conexion)
            cmd.Table = "Articulo_PregFrecuentes"
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            cmd.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))
            cmd.Where(New TField("PregFrec_Id"), OperadoresFiltros.Igual, New TValue(pPreguntaId))
            If cmd.Execute Then
                Dim cmd2 As New TUpdate(_Transaccion.Conexion)
                ' Rows are applied in table order. When ids shift down, listing them by ascending
                ' old id keeps each target id free, e.g. after deleting 2 from ids 1 to 4, 3
                ' becomes 2 and then 4 becomes 3. The delete has already run when this loop
                ' starts, and the first failed update returns False with the earlier updates
                ' already executed.
                For Each row As DataRow In pDs.Tables(0).Rows()
                    cmd2.Clear()
                    cmd2.Table = "Articulo_PregFrecuentes"
                    cmd2.SetValue("PregFrec_Id", New TValue(row("IdNew")))
                    cmd2.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                    cmd2.Where(New TField("PregFrec_Id"), OperadoresFiltros.Igual, New TValue(row("PregFrec_Id")))
                    cmd2.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(row("Articulo_Id")))

                    If cmd2.Execute Then
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, cmd2.MSG_Error, "Modificar")
                        _MsgError = cmd2.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "Remove")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Moves the current question one place up by swapping positions with its neighbour. _Cols must
    ''' hold Emp_Id, Articulo_Id and PregFrec_Id, and ListKey reloads the full row so the current
    ''' Orden is fresh.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Dim row As TRegArticuloPregFrecuentes
        Try
            If ListKey() = False Then Return False
            Dim OrdenActual As Integer = _Cols.Orden
            ' For example, a question at position 3 moves to 2, and the question found at 2 is
            ' then set to 3.
            Dim Nuevo_Orden As Integer = OrdenActual - 1
            row = ListKeyXOrden(Nuevo_Orden)
            ' At position 1 there is no neighbour, so ListKeyXOrden sets _Eof and the method
            ' returns False before any update runs.
            If _Eof Then Return False
            Dim CmdUP As New TUpdate(_Transaccion.Conexion)
            CmdUP.Table = "Articulo_PregFrecuentes"
            CmdUP.SetValue("PregFrec_Orden", New TValue(Nuevo_Orden))
            CmdUP.SetValue("PregFrec_Fec_Actualizacion", New TField("Getdate()"))
            CmdUP.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            CmdUP.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            CmdUP.Where(New TField("PregFrec_id"), OperadoresFiltros.Igual, New TValue(_Cols.PregFrec_Id))
            ' This row is updated first and the neighbour second, so between the two updates both
            ' rows hold Nuevo_Orden.
            If CmdUP.Execute = False Then Throw New Exception(CmdUP.MSG_Error)
            ' Modificar Orden de el anterior 
            If Modificar_Orden(OrdenActual, row) = False Then Throw New Exception(_MsgError)

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Mirror of Subir_Nivel that swaps with the next position. For example, a question at 2
    ''' becomes 3 and the one at 3 becomes 2. For the last question no row matches OrdenActual + 1,
    ''' so it returns False without changes.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Dim row As TRegArticuloPregFrecuentes
        Try
            If ListKey() = False Then Return False
            Dim OrdenActual As Integer = _Cols.Orden
            Dim Nuevo_Orden As Integer = OrdenActual + 1
            row = ListKeyXOrden(Nuevo_Orden)
            If _Eof Then Return False
            Dim CmdUP As New TUpdate(_Transaccion.Conexion)
            CmdUP.Table = "Articulo_PregFrecuentes"
            CmdUP.SetValue("PregFrec_Orden", New TValue(Nuevo_Orden))
            CmdUP.SetValue("PregFrec_Fec_Actualizacion", New TField("Getdate()"))
            CmdUP.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            CmdUP.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            CmdUP.Where(New TField("PregFrec_id"), OperadoresFiltros.Igual, New TValue(_Cols.PregFrec_Id))
            If CmdUP.Execute = False Then Throw New Exception(CmdUP.MSG_Error)
            ' Modificar Orden de el anterior 
            If Modificar_Orden(OrdenActual, row) = False Then Throw New Exception(_MsgError)

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Finds the question at position pOrden for the company and article in _Cols and replaces
    ''' _Data with the result. The returned record holds only Articulo_Id, PregFrec_Id and Orden,
    ''' not Emp_Id. If several rows share the position, the first one returned is used. On no match
    ''' or failure it returns an empty record, and callers test _Eof to tell the cases apart.
    ''' </summary>
    Public Function ListKeyXOrden(pOrden As Integer) As TRegArticuloPregFrecuentes
        Dim _Row As New TRegArticuloPregFrecuentes
        Try

            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Emp_Id"))
            Cmd.Selected(New TField("A", "Articulo_Id"))
            Cmd.Selected(New TField("A", "PregFrec_id"))
            Cmd.Selected(New TField("A", "PregFrec_Orden"))
            Cmd.From(New TFrom("Articulo_PregFrecuentes", "A", True))
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("A", "PregFrec_Orden"), OperadoresFiltros.Igual, New TValue(pOrden))
            Cmd.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Cmd.Open Then
                If Cmd.RowCount > 0 Then
                    _Eof = False
                    'Columna llave
                    Clear()
                    _Data.Tables.Add(Cmd.Data)

                    With _Data.Tables.Item(0).Rows(0)
                        _Row.Articulo_Id = .Item("Articulo_Id")
                        _Row.PregFrec_Id = .Item("PregFrec_id")
                        _Row.Orden = .Item("PregFrec_Orden")
                    End With
                    Return _Row
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Clears the current record when no row has that position. Subir_Nivel and
                    ' Bajar_Nivel return right after this, so they never use the cleared keys.
                    _Cols.Initialize()
                    Return _Row
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "ListKeyXOrden")
                _MsgError = Cmd.MSG_Error
                Return _Row
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return _Row
        End Try

    End Function

#End Region
#Region "Metodos Generador"
    ''' <summary>
    ''' Returns False without building any command. Inserts in this class go through Insert_unitario
    ''' and ArticuloPregFrecuentes_Guarda.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Returns False without building any command. Deletes in this class go through
    ''' Eliminar_Unitario and ArticuloPregFrecuentes_Elimina.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Returns False without building any command. Positions are changed through Subir_Nivel,
    ''' Bajar_Nivel and Modificar_Orden.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Loads one question by the three key fields in _Cols into _Data and, through Record_Load,
    ''' back into _Cols. It returns False both when no row matches (and then clears _Cols) and when
    ''' the query fails.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            'Armar el select
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "Emp_Id"))
            cmd.Selected(New TField("A", "PregFrec_Id"))
            cmd.Selected(New TField("A", "Articulo_Id"))
            cmd.Selected(New TField("A", "PregFrec_Orden"))
            cmd.Selected(New TField("A", "PregFrec_Descripcion"))
            cmd.Selected(New TField("A", "PregFrec_Fec_Actualizacion"))
            cmd.From(New TFrom("Articulo_PregFrecuentes", "A", True))
            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("A", "PregFrec_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PregFrec_Id))
            cmd.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If cmd.Open Then
                If cmd.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(cmd.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "ListKey")
                _MsgError = cmd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Loads every question of Param.Empresa and Param.Articulo into _Data table 0, sorted by
    ''' position, with columns aliased Id, Descripcion and Orden. These are the names
    ''' ArticuloPregFrecuentes_Guarda reads, and DataRow lookup by name ignores case. An empty
    ''' result still returns True, with _Eof set to True.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim bProceso As Boolean
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "PregFrec_Id", "Id"))
            cmd.Selected(New TField("A", "PregFrec_Descripcion", "Descripcion"))
            cmd.Selected(New TField("A", "PregFrec_Orden", "Orden"))
            cmd.From(New TFrom("Articulo_PregFrecuentes", "A", True))
            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            cmd.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            cmd.OrdenBy(New TField("A", "PregFrec_Orden"), TipoOrden.Ascendente)

            If cmd.Open Then
                _Eof = cmd.RowCount <= 0
                Clear()
                _Data.Tables.Add(cmd.Data)

                _MsgError = ""
                ' _Cols is reset so a record loaded earlier does not stay current alongside the
                ' list.
                _Cols.Initialize()
                bProceso = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "List")
                _MsgError = cmd.MSG_Error
                Return False
            End If
            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same query as List, returned as records instead of being stored in _Data. Only PregFrec_Id,
    ''' Descripcion and Orden are filled. No rows gives an empty list. A failed query returns
    ''' Nothing with _MsgError set, but unlike the other methods it is not passed to Save_Msg.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegArticuloPregFrecuentes)
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            Dim _Row As New List(Of TRegArticuloPregFrecuentes)
            cmd.Selected(New TField("A", "PregFrec_Id", "Id"))
            cmd.Selected(New TField("A", "PregFrec_Descripcion", "Descripcion"))
            cmd.Selected(New TField("A", "PregFrec_Orden", "Orden"))
            cmd.From(New TFrom("Articulo_PregFrecuentes", "A", True))
            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            cmd.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            cmd.OrdenBy(New TField("A", "PregFrec_Orden"), TipoOrden.Ascendente)

            If cmd.Open Then
                _Row = (From DataRow As Object In cmd.Data.Rows
                                        Select New TRegArticuloPregFrecuentes() With {
                                                     .PregFrec_Id = DataRow("Id"), _
                                                     .Descripcion = DataRow("Descripcion"), _
                                                     .Orden = DataRow("Orden")
                                        }).ToList
            Else
                Throw New Exception(cmd.MSG_Error)
            End If
            Return _Row

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of _Data table 0 into _Cols. It needs the six columns selected by
    ''' ListKey, so it is called only after ListKey has replaced _Data.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        'Carga las columnas
        _Cols.Initialize()
        With _Data.Tables.Item(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.PregFrec_Id = .Item("PregFrec_Id")
            _Cols.Orden = .Item("PregFrec_Orden")
            _Cols.Descripcion = .Item("PregFrec_Descripcion")
            _Cols.Fec_Actualizacion = .Item("PregFrec_Fec_Actualizacion")
        End With
    End Sub
    ''' <summary>
    ''' Returns MAX(PregFrec_Id) + 1 among rows with the same Emp_Id and Articulo_Id in _Cols, so
    ''' ids are unique only within one company and article. For example, ids 1, 2 and 5 give 6. With
    ''' no rows, MAX is DBNull and the result is 1. A failed query throws, and every caller catches
    ''' it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "PregFrec_Id"), "Maximo"))
        Sql.From(New TFrom("Articulo_PregFrecuentes", "A", True))
        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Same calculation on PregFrec_Orden. For example, positions 1 to 4 give 5, and an article
    ''' with no questions starts at 1.
    ''' </summary>
    Private Function GetNext_Orden() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "PregFrec_Orden"), "Maximo"))
        Sql.From(New TFrom("Articulo_PregFrecuentes", "A", True))
        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function


    ''' <summary>
    ''' Sets the neighbour row identified by pId to pOrdenActual. The company comes from
    ''' _Cols.Emp_Id because the record built by ListKeyXOrden does not carry Emp_Id.
    ''' </summary>
    Private Function Modificar_Orden(ByVal pOrdenActual As Integer, pId As TRegArticuloPregFrecuentes) As Boolean
        Try
            Dim cmd As New TUpdate(_Transaccion.Conexion)
            cmd.Table = "Articulo_PregFrecuentes"
            cmd.SetValue("PregFrec_Orden", New TValue(pOrdenActual))
            cmd.SetValue("PregFrec_Fec_Actualizacion", New TField("Getdate()"))
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pId.Articulo_Id))
            cmd.Where(New TField("PregFrec_id"), OperadoresFiltros.Igual, New TValue(pId.PregFrec_Id))
            If cmd.Execute = False Then Throw New Exception(cmd.MSG_Error)
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modificar_Orden")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every question of pParam.Empresa and pParam.Articulo. It is used only as the first
    ''' step of ArticuloPregFrecuentes_Guarda.
    ''' </summary>
    Private Function ArticuloPregFrecuentes_Elimina(ByVal pParam As ParamFilter) As Boolean

        Try
            'Eliminar 
            Dim cmd As New TDelete(_Transaccion.Conexion)
            cmd.Table = "Articulo_PregFrecuentes"
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            cmd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))


            If cmd.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "Remove")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves an article's questions by replacing them: it deletes all existing rows, then inserts
    ''' one row per row of _Data table 0. Description and position come from each row, and company
    ''' and article come from pParam. It returns True only when at least one row was inserted. If
    ''' the delete fails it returns False with the delete's message. If _Data is Nothing or its
    ''' table has no rows, it returns False after the delete with _MsgError unchanged.
    ''' </summary>
    Public Function ArticuloPregFrecuentes_Guarda(pParam As ParamFilter) As Boolean
        Dim bProceso As Boolean
        Try
            'Eliminar consulta
            If ArticuloPregFrecuentes_Elimina(pParam) Then
                'Insertar
                If Not IsNothing(_Data) Then
                    For Each row As DataRow In _Data.Tables.Item(0).Rows
                        ' Reads columns named descripcion and Orden, which match the aliases List
                        ' produces.
                        _Cols.Descripcion = row.Item("descripcion")
                        _Cols.Orden = row.Item("Orden")

                        ' _Cols is overwritten on every row, so whatever record was loaded before
                        ' this call is lost.
                        _Cols.Emp_Id = pParam.Empresa
                        _Cols.Articulo_Id = pParam.Articulo

                        'Armar el select
                        Dim cmd As New TInsert(_Transaccion.Conexion)
                        cmd.Table = "Articulo_PregFrecuentes"
                        cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        ' Each GetNext_Identity call sees the rows inserted earlier in the loop on
                        ' the same connection, so after the delete, three rows get ids 1, 2 and 3
                        ' in table order. Positions are kept as given rather than recomputed.
                        cmd.Into("PregFrec_Id", New TValue(Me.GetNext_Identity()))
                        cmd.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                        cmd.Into("PregFrec_Descripcion", New TValue(_Cols.Descripcion))
                        cmd.Into("PregFrec_Orden", New TValue(_Cols.Orden))
                        cmd.Into("PregFrec_Fec_Actualizacion", New TValue(Now))

                        ' bProceso is set before Execute runs, but a failed insert returns False
                        ' directly, so True is reached only when every insert succeeded.
                        bProceso = True

                        If cmd.Execute Then

                        Else
                            MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "Insert")
                            _MsgError = cmd.MSG_Error
                            Return False
                        End If
                    Next
                End If
            End If

            Return bProceso
        Catch ex As Exception
            ' Exceptions here are logged and stored in _MsgError.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ArticuloPregFrecuentes_Guarda")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns every question of one company across all articles, in the order the database returns
    ''' them. Zero rows gives an empty list. A query that fails to open returns Nothing without
    ''' logging, and an exception returns Nothing and is logged.
    ''' </summary>
    Public Function ArticuloPregFrecuentes_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloPregFrecuentes)

        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            Dim _Row As New List(Of TRegArticuloPregFrecuentes)

            cmd.Selected(New TField("A", "Emp_Id", "EmpId"))
            cmd.Selected(New TField("A", "Articulo_Id", "ArticuloId"))
            cmd.Selected(New TField("A", "PregFrec_id", "Id"))
            cmd.Selected(New TField("A", "PregFrec_Descripcion", "Descripcion"))
            cmd.Selected(New TField("A", "PregFrec_Orden", "Orden"))

            cmd.From(New TFrom("Articulo_PregFrecuentes", "A", True))

            ' The filter names Emp_Id without the A alias, unlike the selected fields. Only one
            ' table is in the FROM clause, so the name is not ambiguous.
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If cmd.Open Then
                If cmd.RowCount > 0 Then

                    _Row = (From DataRow As Object In cmd.Data.Rows
                                            Select New TRegArticuloPregFrecuentes() With {
                                                 .Emp_Id = DataRow("EmpId"),
                                                 .Articulo_Id = DataRow("ArticuloId"), _
                                                 .PregFrec_Id = DataRow("Id"), _
                                                 .Descripcion = DataRow("Descripcion"), _
                                                 .Orden = DataRow("Orden")
                                            }).ToList
                End If
            Else
                _Row = Nothing
            End If
            Return _Row
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region
End Class
