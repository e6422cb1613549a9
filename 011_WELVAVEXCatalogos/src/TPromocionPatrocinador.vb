' Manages sponsor promotions for a company. It creates, edits, deletes and reads promotion header
' rows in Promocion_Patrocinador, and keeps their linked branches in
' Promocion_Patrocinador_Sucursal and their linked articles in Promocion_Patrocinador_Articulo.
' Every statement runs on the connection held by the inherited _Transaccion. The multi-step
' operations open a transaction, run their steps in order and commit, or roll back on the first
' failure. The key pair Emp_Id and Promocion_Id in _Cols is shared state: ListKey loads it, or it
' is set from the first row of an incoming table, and the private helpers read it, so it must be
' set before they run. Public methods report failure through a False or Nothing result plus
' _MsgError, and most reads leave their rows in _Data with _Eof marking an empty result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Catalogos.TCatalogos

Public Class TPromocionPatrocinador
    Inherits TManagerTable

    ''' <summary>
    ''' The current promotion record. Its Emp_Id and Promocion_Id are the keys for every write and
    ''' for ListKey. Record_Load fills it, and the list methods reset it through Initialize.
    ''' </summary>
    Private _Cols As New TRegPromocionPatrocinador
    ''' <summary>
    ''' Change log used only by Remove and RemoveArticulo, which stamp it with this type's name
    ''' before adding entries.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL

    ''' <summary>
    ''' Every query, insert, update and delete in this class is built on _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col swaps the whole record object, so the keys and values of the new object are the
    ''' ones later writes use.
    ''' </summary>
    Public Property Col() As TRegPromocionPatrocinador
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPromocionPatrocinador)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a new promotion header. The date-overlap check runs first. Then the next per-company Id
    ''' is written into _Cols.Promocion_Id, so the caller can read the new key after a True result.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            ' The overlap search excludes whatever Promocion_Id is in _Cols at this point; the new
            ' Id is assigned only after the check.
            If (Existe_Promocion_Vigente()) Then
                Throw New Exception("Ya existe una promoción vigente para esas fechas")
            End If

            Dim MyInsert As New TInsert(_Transaccion.Conexion)

            ' Assigned before the column list is built, because the Promocion_Id value inserted
            ' below is read back from _Cols.
            _Cols.Promocion_Id = GetNext_Identity()

            MyInsert.Table = "promocion_patrocinador"

            MyInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            MyInsert.Into("Promocion_Id", New TValue(_Cols.Promocion_Id))
            MyInsert.Into("Promocion_Nombre", New TValue(_Cols.Nombre))
            MyInsert.Into("Promocion_Cantidad_Cupones", New TValue(_Cols.Cantidad_Cupones))
            MyInsert.Into("Promocion_Min_Monto_Compra", New TValue(_Cols.Min_Monto_Compra))
            MyInsert.Into("Promocion_Min_Patrocinadores", New TValue(_Cols.Min_Patrocinadores))
            MyInsert.Into("Promocion_Limite_Cupones", New TValue(_Cols.Limite_Cupones))
            MyInsert.Into("Promocion_Faltante_Patrocinadores", New TValue(_Cols.FaltantesPatrocinadores))
            MyInsert.Into("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            MyInsert.Into("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            MyInsert.Into("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            MyInsert.Into("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            MyInsert.Into("Promocion_Dia1", New TValue(_Cols.Dia1))
            MyInsert.Into("Promocion_Dia2", New TValue(_Cols.Dia2))
            MyInsert.Into("Promocion_Dia3", New TValue(_Cols.Dia3))
            MyInsert.Into("Promocion_Dia4", New TValue(_Cols.Dia4))
            MyInsert.Into("Promocion_Dia5", New TValue(_Cols.Dia5))
            MyInsert.Into("Promocion_Dia6", New TValue(_Cols.Dia6))
            MyInsert.Into("Promocion_Dia7", New TValue(_Cols.Dia7))
            ' The update stamp is the local clock at the moment of the call, not a value taken
            ' from _Cols.
            MyInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now))

            ' A failed Execute is logged and copied to _MsgError. Exceptions, including the
            ' overlap error thrown above, end the same way in the Catch, so the caller only ever
            ' sees False.
            If MyInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, MyInsert.MSG_Error, "Insert")
                _MsgError = MyInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the row matched by _Cols.Emp_Id and _Cols.Promocion_Id. The
    ''' key columns themselves are never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim MyUpdate As New TUpdate(_Transaccion.Conexion)

            MyUpdate.Table = "promocion_patrocinador"

            MyUpdate.SetValue("Promocion_Nombre", New TValue(_Cols.Nombre))
            MyUpdate.SetValue("Promocion_Cantidad_Cupones", New TValue(_Cols.Cantidad_Cupones))
            MyUpdate.SetValue("Promocion_Min_Monto_Compra", New TValue(_Cols.Min_Monto_Compra))
            MyUpdate.SetValue("Promocion_Min_Patrocinadores", New TValue(_Cols.Min_Patrocinadores))
            MyUpdate.SetValue("Promocion_Limite_Cupones", New TValue(_Cols.Limite_Cupones))
            MyUpdate.SetValue("Promocion_Faltante_Patrocinadores", New TValue(_Cols.FaltantesPatrocinadores))
            MyUpdate.SetValue("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            MyUpdate.SetValue("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            MyUpdate.SetValue("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            MyUpdate.SetValue("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            MyUpdate.SetValue("Promocion_Dia1", New TValue(_Cols.Dia1))
            MyUpdate.SetValue("Promocion_Dia2", New TValue(_Cols.Dia2))
            MyUpdate.SetValue("Promocion_Dia3", New TValue(_Cols.Dia3))
            MyUpdate.SetValue("Promocion_Dia4", New TValue(_Cols.Dia4))
            MyUpdate.SetValue("Promocion_Dia5", New TValue(_Cols.Dia5))
            MyUpdate.SetValue("Promocion_Dia6", New TValue(_Cols.Dia6))
            MyUpdate.SetValue("Promocion_Dia7", New TValue(_Cols.Dia7))
            MyUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(Now))
            ' Both key conditions are needed because Promocion_Id is only unique within a company:
            ' GetNext_Identity numbers promotions per Emp_Id.
            MyUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, MyUpdate.MSG_Error, "Update")
                _MsgError = MyUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the promotion together with its article and branch links inside one transaction. The
    ''' child tables are cleared before the header row, so no article or branch rows remain under
    ''' the removed key. Any failed delete throws, and the Catch rolls all of them back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' Concepto is set before any Add, so each entry is tagged with this class's name.
            _Bitacora.Concepto = Me.GetType.Name

            Dim MyDelete As New TDelete(_Transaccion.Conexion)

            MyDelete.Table = "Promocion_Patrocinador_Articulo"
            MyDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyDelete.Execute Then
                ' MyDelete.SQL is the text of the statement just run; it is stored with the
                ' company Id as the log entry.
                _Bitacora.Add("Promocion_Patrocinador_Articulo", MyDelete.SQL, _Cols.Emp_Id)
            Else
                Throw New Exception(MyDelete.MSG_Error)
            End If
            MyDelete.Clear()

            MyDelete.Table = "Promocion_Patrocinador_Sucursal"
            MyDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyDelete.Execute Then
                _Bitacora.Add("Promocion_Patrocinador_Sucursal", MyDelete.SQL, _Cols.Emp_Id)
            Else
                Throw New Exception(MyDelete.MSG_Error)
            End If
            MyDelete.Clear()

            MyDelete.Table = "Promocion_Patrocinador"
            MyDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyDelete.Execute Then
                _Bitacora.Add("Promocion_Patrocinador", MyDelete.SQL, _Cols.Emp_Id)
            Else
                Throw New Exception(MyDelete.MSG_Error)
            End If

            ' The log is saved before the deletions are committed, so a failed log write rolls
            ' them back. _Bitacora collects one entry per successful delete.
            If Not _Bitacora.Guardar Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one promotion into _Cols by its full key. It returns True only when a row is found. A
    ''' missing row sets _Eof, resets _Cols and returns False with the message "No hay datos".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim MyQuery As New TQuery(_Transaccion.Conexion)

            MyQuery.Selected(New TField("A", "Emp_Id"))
            MyQuery.Selected(New TField("A", "Promocion_Id"))
            MyQuery.Selected(New TField("A", "Promocion_Nombre"))
            MyQuery.Selected(New TField("A", "Promocion_Cantidad_Cupones"))
            MyQuery.Selected(New TField("A", "Promocion_Min_Monto_Compra"))
            MyQuery.Selected(New TField("A", "Promocion_Min_Patrocinadores"))
            MyQuery.Selected(New TField("A", "Promocion_Limite_Cupones"))
            MyQuery.Selected(New TField("A", "Promocion_Faltante_Patrocinadores"))
            MyQuery.Selected(New TField("A", "Promocion_Fecha_Inicio"))
            MyQuery.Selected(New TField("A", "Promocion_Fecha_Final"))
            MyQuery.Selected(New TField("A", "Promocion_Hora_Inicio"))
            MyQuery.Selected(New TField("A", "Promocion_Hora_Final"))
            MyQuery.Selected(New TField("A", "Promocion_Dia1"))
            MyQuery.Selected(New TField("A", "Promocion_Dia2"))
            MyQuery.Selected(New TField("A", "Promocion_Dia3"))
            MyQuery.Selected(New TField("A", "Promocion_Dia4"))
            MyQuery.Selected(New TField("A", "Promocion_Dia5"))
            MyQuery.Selected(New TField("A", "Promocion_Dia6"))
            MyQuery.Selected(New TField("A", "Promocion_Dia7"))
            ' Record_Load reads these columns by name, so a column dropped from this list makes
            ' its Item lookup fail.
            MyQuery.From(New TFrom("Promocion_Patrocinador", "A", True))
            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyQuery.Open Then
                If MyQuery.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load takes row 0 of _Data.Tables(0), so the query result is added
                    ' only after Clear.
                    Clear()
                    _Data.Tables.Add(MyQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, MyQuery.MSG_Error, "ListKey")
                _MsgError = MyQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with a company's promotions for display, ordered by name. TipoFiltro adds at
    ''' most one extra filter: TParam.Nombre adds a Parecido match on the name, and TParam.Id adds
    ''' an exact Id match. Any other value lists every promotion of Param.Empresa. An empty result
    ''' still returns True with _Eof set; only a failed query returns False.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim MyQuery As New TQuery(_Transaccion.Conexion)

            MyQuery.Selected(New TField("A", "Promocion_Id", "Id"))
            MyQuery.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            ' The dates come back as text in the FormatoFechas.MMddYYYY format, for display.
            ' Lista selects the raw date values instead, because it assigns them to typed fields.
            MyQuery.Selected(New TDateTOString(New TField("A", "Promocion_Fecha_Inicio"), FormatoFechas.MMddYYYY, "Inicia"))
            MyQuery.Selected(New TDateTOString(New TField("A", "Promocion_Fecha_Final"), FormatoFechas.MMddYYYY, "Finaliza"))
            MyQuery.From(New TFrom("Promocion_Patrocinador", "A", True))

            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then

                MyQuery.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Id Then

                MyQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            End If

            MyQuery.OrdenBy(New TField("A", "Promocion_Nombre"))

            If MyQuery.Open Then
                _Eof = (MyQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(MyQuery.Data)
                _MsgError = ""
                ' _Cols is reset because the listed rows do not describe a single current record.
                ' A later write needs ListKey or explicit key values first.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, MyQuery.MSG_Error, "List")
                _MsgError = MyQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filters and order as List, but returns the rows as records instead of keeping
    ''' them in _Data, and leaves _Eof untouched. Zero rows give an empty list, while a failed query
    ''' or an error during conversion gives Nothing. Callers must therefore check for Nothing before
    ''' iterating.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegPromocionPatrocinador)
        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)

            Dim ListaPromociones As New List(Of TRegPromocionPatrocinador)

            MyQuery.Selected(New TField("A", "Promocion_Id", "Id"))
            MyQuery.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            MyQuery.Selected(New TField("A", "Promocion_Fecha_Inicio", "Inicia"))
            MyQuery.Selected(New TField("A", "Promocion_Fecha_Final", "Finaliza"))
            MyQuery.From(New TFrom("Promocion_Patrocinador", "A", True))

            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then

                MyQuery.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Id Then

                MyQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            End If

            MyQuery.OrdenBy(New TField("A", "Promocion_Nombre"))

            If MyQuery.Open Then
                ' Only Promocion_Id, Nombre, Fecha_Inicio and Fecha_Final are set on each record.
                ' Every other field keeps the value the TRegPromocionPatrocinador constructor
                ' gives it.
                ListaPromociones = (From A In MyQuery.Data.Rows Select New TRegPromocionPatrocinador() With {.Promocion_Id = A("Id"), .Nombre = A("Nombre"), .Fecha_Inicio = A("Inicia"), .Fecha_Final = A("Finaliza")}).ToList
            Else
                Throw New Exception(MyQuery.MSG_Error)
            End If

            Return ListaPromociones
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the branch tree for Param.Empresa through ObtenerNiveles, then sets the Activo cell
    ''' to True on each branch that already has Param.Promocion assigned. One query runs per branch
    ''' row. A branch whose query fails is logged and left False, and the loop goes on, so the
    ''' result can be True even when some checks failed. False comes only from ObtenerNiveles
    ''' failing, or from an exception thrown by it or outside the loop.
    ''' </summary>
    Public Function ObtenerLocalizacion(Param As ParamFilter) As Boolean
        Try

            If ObtenerNiveles(Param) Then

                ' With no branch rows, the loop is skipped and True is still returned.
                If (Not _Eof) Then

                    Dim MyQuery As New TQuery(_Transaccion.Conexion)

                    For Each F As DataRow In _Data.Tables(0).Rows
                        Try
                            MyQuery.Clear()
                            MyQuery.Selected(New TField("A", "Emp_Id"))
                            MyQuery.From(New TFrom("Promocion_Patrocinador_Sucursal", "A", True))
                            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            MyQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(F("Suc_id")))
                            MyQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Promocion))

                            If MyQuery.Open Then
                                If MyQuery.RowCount > 0 Then
                                    ' This assignment works because ObtenerNiveles makes the
                                    ' Activo column writable after loading it.
                                    F("Activo") = True
                                End If
                            Else
                                Save_Msg(Me, MyQuery.MSG_Error, "ObtenerLocalizacion")
                            End If


                        Catch ex As Exception
                            Save_Msg(Me, ex.Message, ex.Source)
                            _MsgError = ex.Message
                        End Try
                    Next

                End If

            Else
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves a branch selection in one transaction. Each pDt row needs Emp_Id, Promocion_Id, Suc_Id
    ''' and Activo, and the first row supplies the promotion key. One timestamp, taken once, is
    ''' written to the header and to every branch row, so they all carry the same
    ''' Promocion_Fec_Actualizacion.
    ''' </summary>
    Public Function SalvarLocalizacionPatrocinador(pDt As DataTable) As Boolean
        Try

            Dim Fecha_Act As DateTime = Now

            _Transaccion.BeginTransaction()

            ' Must run first: it copies the key from pDt's first row into _Cols, and the two date
            ' updates below select by that key. An empty pDt fails here, so the transaction is
            ' rolled back.
            If Not Guardar_Sucursal_Promocion(pDt, Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Fecha_Promocion(Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            ' Branch rows inserted by the first step get the shared timestamp here, replacing the
            ' Now they were inserted with.
            If Not Modificar_Sucursales_Promocion(Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the same update stamp on every article row of the promotion in _Cols. It neither logs
    ''' nor rolls back; callers turn its False into an exception inside their own transaction.
    ''' </summary>
    Private Function Modificar_Detalle_Promocion_Patr(pFecha_Act As DateTime) As Boolean
        Try
            Dim MyUpdate As New TUpdate(_Transaccion.Conexion)

            MyUpdate.Table = "Promocion_Patrocinador_Articulo"

            MyUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            MyUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyUpdate.Execute Then
                Return True
            Else
                _MsgError = MyUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlinks one article from the promotion in _Cols. It then refreshes the update stamp on the
    ''' header, the branch rows and the remaining article rows, all in one transaction. The key must
    ''' already be in _Cols before the call.
    ''' </summary>
    Public Function RemoveArticulo(pArticuloId As String) As Boolean
        Try
            ' One timestamp for the three updates below, so the header, branch and article stamps
            ' match.
            Dim Fecha_Bdd As DateTime = Now

            _Transaccion.BeginTransaction()

            _Bitacora.Concepto = Me.GetType.Name

            Dim MyDelete As New TDelete(_Transaccion.Conexion)

            MyDelete.Table = "Promocion_Patrocinador_Articulo"
            MyDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            MyDelete.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))

            If MyDelete.Execute Then
                ' Only the delete goes into the log; the three timestamp updates are not added to
                ' _Bitacora.
                _Bitacora.Add("Promocion_Patrocinador_Articulo", MyDelete.SQL, _Cols.Emp_Id)
            Else
                Throw New Exception(MyDelete.MSG_Error)
            End If

            If Not Modificar_Fecha_Promocion(Fecha_Bdd) Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Sucursales_Promocion(Fecha_Bdd) Then
                Throw New Exception(_MsgError)
            End If

            ' Runs after the delete, so only the articles still linked receive the new stamp.
            If Not Modificar_Detalle_Promocion_Patr(Fecha_Bdd) Then
                Throw New Exception(_MsgError)
            End If

            ' As in Remove, the log is saved before the article delete and date updates are
            ' committed, so a log failure rolls them back.
            If Not _Bitacora.Guardar Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links articles to a promotion in one transaction. Each pData row needs Id, EmpId and
    ''' ArticuloId, names that differ from the ones SalvarLocalizacionPatrocinador reads. Only the
    ''' first row's Id and EmpId are read into _Cols, so every row is treated as belonging to that
    ''' promotion. Articles already linked are skipped, and then the header, branch and article rows
    ''' all get the same timestamp.
    ''' </summary>
    Public Function AsociarArticulo(pData As DataTable) As Boolean
        Try
            ' The transaction opens before the first row is read. A failure reading pData, such as
            ' an empty table, therefore reaches RollBack with a transaction open.
            _Transaccion.BeginTransaction()
            Dim Fecha_Act As DateTime = Now

            _Cols.Promocion_Id = pData.Rows.Item(0)("Id")
            _Cols.Emp_Id = pData.Rows.Item(0)("EmpId")

            For Each F As DataRow In pData.Rows
                Dim pArticuloId As String = F("ArticuloId")

                ' If the check's query fails, it throws, and every article linked so far in this
                ' call is rolled back.
                If (Not EstaArticuloAsociadoPromocion(pArticuloId)) Then
                    If (Not AsociarArticuloAPromocion(pArticuloId, Fecha_Act)) Then
                        Throw New Exception(_MsgError)
                    End If
                End If
            Next

            If Not Modificar_Fecha_Promocion(Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Sucursales_Promocion(Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            ' Covers the articles just inserted as well as those already linked, so all of them
            ' end up stamped with Fecha_Act.
            If Not Modificar_Detalle_Promocion_Patr(Fecha_Act) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the articles linked to Param.Promocion of Param.Empresa, taking their names from
    ''' Articulo_Info joined on Articulo_Id. TipoFiltro TParam.Id narrows the list to
    ''' Param.Articulo, and TParam.Nombre matches the article name with Parecido; any other value
    ''' lists all linked articles. No sort order is requested. Zero rows set _Eof and still return
    ''' True.
    ''' </summary>
    Public Function ListArticulosXPromocion(Param As ParamFilter) As Boolean
        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)

            MyQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            MyQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            MyQuery.From(New TFrom("Promocion_Patrocinador_Articulo", "A", True))
            MyQuery.From(New TFrom("Articulo_Info", "B", True))

            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            MyQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Promocion))
            MyQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If Param.TipoFiltro = TParam.Id Then

                MyQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            ElseIf Param.TipoFiltro = TParam.Nombre Then

                MyQuery.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            End If

            If MyQuery.Open Then
                _Eof = (MyQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(MyQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, MyQuery.MSG_Error, "ListArticulosXPromocion")
                _MsgError = MyQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes the branch links match pDt row by row. Activo True inserts a link when none exists,
    ''' and branches already linked are left as they are. Activo False deletes the link. For
    ''' example, rows (Suc 5, True) and (Suc 6, False), with 5 not yet linked, insert 5 and delete
    ''' 6. The first failing check, insert or delete throws out of the loop, leaving _MsgError set,
    ''' and the function returns False.
    ''' </summary>
    Private Function Guardar_Sucursal_Promocion(pDt As DataTable, pFecha_Act As DateTime) As Boolean
        Try

            Dim Contador As Integer = 0
            Dim Id_Suc As Integer = 0
            Dim Activo As Boolean = False

            ' These keys drive every query in the loop and also the date updates the caller runs
            ' afterwards.
            _Cols.Emp_Id = CInt(pDt.Rows.Item(0)("Emp_Id"))
            _Cols.Promocion_Id = CInt(pDt.Rows.Item(0)("Promocion_Id"))

            For Each F As DataRow In pDt.Rows
                ' Contador advances once per pass, so the row read by index is always the same row
                ' as F.
                Id_Suc = pDt.Rows.Item(Contador)("Suc_Id")
                Activo = pDt.Rows.Item(Contador)("Activo")
                Contador += 1
                If Activo Then
                    If Not EstaPromocionAsociadoSucursal(_Cols.Emp_Id, Id_Suc, _Cols.Promocion_Id) Then
                        InsertarPromocionXSucursal(_Cols.Emp_Id, Id_Suc, _Cols.Promocion_Id)
                    End If
                Else
                    BorrarPromocionXSucursal(_Cols.Emp_Id, Id_Suc, _Cols.Promocion_Id)
                End If
            Next

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the header columns of the promotion in _Cols in the same way as Modify, but leaves
    ''' Promocion_Faltante_Patrocinadores unchanged and stamps the row with Now. Errors only set
    ''' _MsgError and are not logged.
    ''' </summary>
    Private Function Modificar_Promocion(pFecha_Act As DateTime) As Boolean
        Try
            Dim MyUpdate As New TUpdate(_Transaccion.Conexion)

            MyUpdate.Table = "Promocion_Patrocinador"

            MyUpdate.SetValue("Promocion_Nombre", New TValue(_Cols.Nombre))
            MyUpdate.SetValue("Promocion_Cantidad_Cupones", New TValue(_Cols.Cantidad_Cupones))
            MyUpdate.SetValue("Promocion_Min_Monto_Compra", New TValue(_Cols.Min_Monto_Compra))
            MyUpdate.SetValue("Promocion_Min_Patrocinadores", New TValue(_Cols.Min_Patrocinadores))
            MyUpdate.SetValue("Promocion_Limite_Cupones", New TValue(_Cols.Limite_Cupones))
            MyUpdate.SetValue("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            MyUpdate.SetValue("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            MyUpdate.SetValue("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            MyUpdate.SetValue("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            MyUpdate.SetValue("Promocion_Dia1", New TValue(_Cols.Dia1))
            MyUpdate.SetValue("Promocion_Dia2", New TValue(_Cols.Dia2))
            MyUpdate.SetValue("Promocion_Dia3", New TValue(_Cols.Dia3))
            MyUpdate.SetValue("Promocion_Dia4", New TValue(_Cols.Dia4))
            MyUpdate.SetValue("Promocion_Dia5", New TValue(_Cols.Dia5))
            MyUpdate.SetValue("Promocion_Dia6", New TValue(_Cols.Dia6))
            MyUpdate.SetValue("Promocion_Dia7", New TValue(_Cols.Dia7))
            MyUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(Now))
            MyUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyUpdate.Execute Then
                Return True
            Else
                _MsgError = MyUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Touches only Promocion_Fec_Actualizacion on the header row. It uses the caller's timestamp
    ''' so the header matches the branch and article rows updated in the same transaction.
    ''' </summary>
    Private Function Modificar_Fecha_Promocion(pFecha_Act As DateTime) As Boolean
        Try
            Dim MyUpdate As New TUpdate(_Transaccion.Conexion)

            MyUpdate.Table = "Promocion_Patrocinador"

            MyUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            MyUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyUpdate.Execute Then
                Return True
            Else
                _MsgError = MyUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the caller's timestamp to every branch row of the promotion in _Cols, selected by the
    ''' same two key columns.
    ''' </summary>
    Private Function Modificar_Sucursales_Promocion(pFecha_Act As DateTime) As Boolean
        Try
            Dim MyUpdate As New TUpdate(_Transaccion.Conexion)

            MyUpdate.Table = "Promocion_Patrocinador_Sucursal"

            MyUpdate.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            MyUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyUpdate.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If MyUpdate.Execute Then
                Return True
            Else
                _MsgError = MyUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the query does not open, the error is raised to the caller.
    ''' </summary>
    Private Function EstaPromocionAsociadoSucursal(pEmpId As Integer, pSucId As Integer, pPromId As Integer) As Boolean
        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)

            MyQuery.Selected(New TField("A", "Promocion_Id"))
            MyQuery.From(New TFrom("Promocion_Patrocinador_Sucursal", "A", True))
            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            MyQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            MyQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(pPromId))

            If MyQuery.Open Then
                If MyQuery.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(MyQuery.MSG_Error)
            End If

        Catch ex As Exception
            ' Throw with no argument rethrows the caught exception with its original stack. The
            ' message is the query's error or the provider's.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A failed Execute or an exception sets _MsgError and is thrown to the caller, so
    ''' Guardar_Sucursal_Promocion returns False.
    ''' </summary>
    Private Sub InsertarPromocionXSucursal(pEmpId As Integer, pSucId As Integer, pPromId As Integer)
        Try
            Dim MyInsert As New TInsert(_Transaccion.Conexion)
            MyInsert.Table = "Promocion_Patrocinador_Sucursal"
            MyInsert.Into("Emp_Id", New TValue(pEmpId))
            MyInsert.Into("Promocion_Id", New TValue(pPromId))
            MyInsert.Into("Suc_Id", New TValue(pSucId))
            MyInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            If Not MyInsert.Execute() Then
                Throw New Exception(MyInsert.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same contract as InsertarPromocionXSucursal: no result is returned, and failures set
    ''' _MsgError and are thrown to the caller.
    ''' </summary>
    Private Sub BorrarPromocionXSucursal(pEmpId As Integer, pSucId As Integer, pPromId As Integer)
        Try
            Dim MyDelete As New TDelete(_Transaccion.Conexion)
            MyDelete.Table = "Promocion_Patrocinador_Sucursal"
            MyDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            MyDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(pPromId))
            MyDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            If Not MyDelete.Execute() Then
                Throw New Exception(MyDelete.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns every branch of Param.Empresa with its three organisational levels, one flat row per
    ''' branch. The rows come from chaining Empresa, Nivel1, Nivel2, Nivel3 and Sucursal on their
    ''' shared Emp_Id and level Ids. Rows with a level Id or Suc_Id of 0 are excluded, and Suc_CEDI
    ''' must equal Param.EsCedi. There is no Try block, so a thrown error reaches the caller; a
    ''' query that does not open returns False.
    ''' </summary>
    Protected Function ObtenerNiveles(Param As ParamFilter) As Boolean

        Dim MyQuery As New TQuery(_Transaccion.Conexion)

        MyQuery.Selected(New TField("A", "Emp_Id"))
        MyQuery.Selected(New TField("A", "Emp_Nombre"))
        MyQuery.Selected(New TField("B", "Nivel1_Id"))
        MyQuery.Selected(New TField("B", "Nivel1_Nombre"))
        MyQuery.Selected(New TField("C", "Nivel2_Id"))
        MyQuery.Selected(New TField("C", "Nivel2_Nombre"))
        MyQuery.Selected(New TField("D", "Nivel3_Id"))
        MyQuery.Selected(New TField("D", "Nivel3_Nombre"))
        MyQuery.Selected(New TField("E", "Suc_Id"))
        MyQuery.Selected(New TField("E", "Suc_Nombre"))
        ' A constant False column on every row. ObtenerLocalizacion later sets it to True for
        ' branches linked to the promotion.
        MyQuery.Selected(New TValue(False, "Activo"))
        MyQuery.From(New TFrom("Empresa", "A", True))
        MyQuery.From(New TFrom("Nivel1", "B", True))
        MyQuery.From(New TFrom("Nivel2", "C", True))
        MyQuery.From(New TFrom("Nivel3", "D", True))
        MyQuery.From(New TFrom("Sucursal", "E", True))


        MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        MyQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        MyQuery.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))
        MyQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        MyQuery.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        MyQuery.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))
        MyQuery.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        MyQuery.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        MyQuery.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        MyQuery.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))
        MyQuery.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        MyQuery.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
        MyQuery.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
        ' Branches are matched to their Nivel3 row on all three level Ids, because a Nivel3 row is
        ' keyed by its Nivel1 and Nivel2 Ids as well.
        MyQuery.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        MyQuery.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        MyQuery.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))
        MyQuery.OrdenBy(New TField("A", "Emp_Nombre"))
        MyQuery.OrdenBy(New TField("B", "Nivel1_Nombre"))
        MyQuery.OrdenBy(New TField("C", "Nivel2_Nombre"))
        MyQuery.OrdenBy(New TField("D", "Nivel3_Nombre"))
        MyQuery.OrdenBy(New TField("E", "Suc_Nombre"))


        If MyQuery.Open Then
            _Eof = (MyQuery.RowCount <= 0)
            Clear()
            _Data.Tables.Add(MyQuery.Data)
            ' Made writable so that ObtenerLocalizacion can assign Activo on these rows.
            _Data.Tables(0).Columns("Activo").ReadOnly = False
            _MsgError = ""
            _Cols.Initialize()
            Return True
        Else
            Save_Msg(Me, MyQuery.MSG_Error, "ObtenerNiveles")
            _MsgError = MyQuery.MSG_Error
            Return False
        End If

    End Function

    ''' <summary>
    ''' Resets _Cols and then copies row 0 of _Data.Tables(0) into it. In this class only ListKey
    ''' calls it, and only after checking that a row exists. The column names must match ListKey's
    ''' select list.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Promocion_Id = .Item("Promocion_Id")
            _Cols.Nombre = .Item("Promocion_Nombre")
            _Cols.Cantidad_Cupones = .Item("Promocion_Cantidad_Cupones")
            _Cols.Min_Monto_Compra = .Item("Promocion_Min_Monto_Compra")
            _Cols.Min_Patrocinadores = .Item("Promocion_Min_Patrocinadores")
            _Cols.Limite_Cupones = .Item("Promocion_Limite_Cupones")
            _Cols.FaltantesPatrocinadores = .Item("Promocion_Faltante_Patrocinadores")
            _Cols.Fecha_Inicio = .Item("Promocion_Fecha_Inicio")
            _Cols.Fecha_Final = .Item("Promocion_Fecha_Final")
            _Cols.Hora_Inicio = .Item("Promocion_Hora_Inicio")
            _Cols.Hora_Final = .Item("Promocion_Hora_Final")
            _Cols.Dia1 = .Item("Promocion_Dia1")
            _Cols.Dia2 = .Item("Promocion_Dia2")
            _Cols.Dia3 = .Item("Promocion_Dia3")
            _Cols.Dia4 = .Item("Promocion_Dia4")
            _Cols.Dia5 = .Item("Promocion_Dia5")
            _Cols.Dia6 = .Item("Promocion_Dia6")
            _Cols.Dia7 = .Item("Promocion_Dia7")
            _Cols.Msg_Error = ""
        End With
    End Sub

    ''' <summary>
    ''' The next Id is counted per company: the MAX(Promocion_Id) for _Cols.Emp_Id plus one. For
    ''' example, existing Ids 3 and 7 give 8. No rows for the company (a NULL max) gives 1; a
    ''' failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim MyQuery As New TQuery(_Transaccion.Conexion)

        MyQuery.Selected(New TMax(New TField("A", "Promocion_Id"), "Maximo"))
        MyQuery.From(New TFrom("Promocion_Patrocinador", "A", True))
        MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If MyQuery.Open Then
            If IsDBNull(MyQuery.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return MyQuery.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(MyQuery.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Looks for another promotion of the same company whose date range touches the Fecha_Inicio to
    ''' Fecha_Final range in _Cols, with both ends included. It tests existing start &lt;= new end
    ''' and existing end &gt;= new start. For example, an existing day 1 to day 10 range clashes
    ''' with a new 10 to 15 range (1 &lt;= 15 and 10 &gt;= 10), but not with 11 to 15 (10 &gt;= 11
    ''' fails). Hours and weekday flags are not compared, and the row with _Cols.Promocion_Id is
    ''' excluded.
    ''' </summary>
    Private Function Existe_Promocion_Vigente() As Boolean
        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)

            MyQuery.Selected(New TField("Promocion_Nombre"))
            MyQuery.From(New TFrom("Promocion_Patrocinador", True))
            MyQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyQuery.Where(New TField("Promocion_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Promocion_Id))
            MyQuery.Where(New TField("Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(_Cols.Fecha_Final))
            MyQuery.Where(New TField("Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(_Cols.Fecha_Inicio))

            If MyQuery.Open Then
                _MsgError = ""
                Return (MyQuery.RowCount > 0)
            Else
                _MsgError = MyQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A failed query is logged and raised, so the caller does not try the insert.
    ''' </summary>
    Private Function EstaArticuloAsociadoPromocion(pArticuloId As String) As Boolean
        Dim MyQuery As New TQuery(_Transaccion.Conexion)

        MyQuery.Selected(New TField("A", "Articulo_Id"))
        MyQuery.From(New TFrom("Promocion_Patrocinador_Articulo", "A", True))
        MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        MyQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))
        MyQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

        If MyQuery.Open Then
            If MyQuery.RowCount > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Save_Msg(Me, MyQuery.MSG_Error, "EstaArticuloAsociadoPromocion")
            Throw New Exception(MyQuery.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Has no Try block. A thrown error goes straight to AsociarArticulo's Catch, while a failed
    ''' Execute returns False with _MsgError, which AsociarArticulo then throws itself. Both paths
    ''' end in the same rollback.
    ''' </summary>
    Private Function AsociarArticuloAPromocion(pArticuloId As String, pFecha_Act As DateTime) As Boolean
        Dim MyInsert As New TInsert(_Transaccion.Conexion)

        MyInsert.Table = "Promocion_Patrocinador_Articulo"
        MyInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
        MyInsert.Into("Articulo_Id", New TValue(pArticuloId))
        MyInsert.Into("Promocion_Id", New TValue(_Cols.Promocion_Id))
        MyInsert.Into("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))

        If MyInsert.Execute Then
            Return True
        Else
            _MsgError = MyInsert.MSG_Error
            Return False
        End If
    End Function

End Class
