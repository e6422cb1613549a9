' Maintains the Moneda (currency) table for one company, identified by Emp_Id, and keeps the
' current record in _Cols. Single-row reads (ListKey, ListBase, ListExtranjera) fill _Data and
' copy the first row into _Cols through Record_Load. Grid reads (List, Lista_Monedas_Extranjeras)
' store the result table in _Data and reinitialize _Cols, while Lista and ListNoLocal return typed
' lists instead. Insert refuses a second local currency; Modify and Establecer_Moneda_Local first
' clear the Moneda_Local flag on the company's currencies through Existe_Moneda_Local and
' Eliminar_Moneda_Local_Actual. Callers set Emp_Id, and Moneda_Id for keyed calls, in Col before
' calling. Failures return False or Nothing and leave the text in _MsgError, often also passed to
' Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports _Operador_Log = WELVAVEX.AccesoDatos.OperadoresFiltros
Public Class TMoneda
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Current record: Record_Load fills it, and every write, delete and keyed read takes its key
    ''' and values from it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegMoneda
    ''' <summary>
    ''' Audit log. Only Remove writes to it.
    ''' </summary>
    Private _Bitacora As New WELVAVEX.BITACORASQL.TBitacoraSQL
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replacing the record object here changes what the following writes and keyed reads use.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegMoneda
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegMoneda)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' A local currency is inserted only when no other local currency exists for the company. A
    ''' non-local one is inserted directly. Exceptions become False with the message in _MsgError,
    ''' without a Save_Msg call.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If _Cols.Local Then
                ' This check runs before Insertar_Moneda assigns the new id, so it compares
                ' against whatever Moneda_Id the record holds now. With 0, any existing local
                ' currency blocks the insert.
                If Existe_Moneda_Local() = False Then
                    Return Insertar_Moneda()
                Else
                    _MsgError = "Ya existe una moneda local definida"
                    Return False
                End If
            Else
                Return Insertar_Moneda()
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marking a record local first clears the flag on all of the company's currencies, then writes
    ''' the record. Existe_Moneda_Local returns False when the only local currency is this same
    ''' record, so no clear is issued in that case.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            If _Cols.Local Then
                If Existe_Moneda_Local() = True Then
                    ' If the clear fails, the update is not attempted and _MsgError keeps the
                    ' clear's message.
                    If Not Eliminar_Moneda_Local_Actual() Then
                        Return False
                    End If
                End If
                Return Modificar_Moneda()
            Else
                Return Modificar_Moneda()
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by Emp_Id and Moneda_Id, then records the executed SQL in the audit log. The method
    ''' returns True once the delete succeeds, even if saving the audit entry fails.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Concepto is the runtime class name, so a subclass would log its own name.
            Me._Bitacora.Concepto = Me.GetType.Name
            Dim oS As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            oS.Table = "Moneda"
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Moneda_Id))
            If oS.Execute = True Then
                ' The logged text is the delete statement the builder produced, tagged with the
                ' company id.
                _Bitacora.Add("Moneda", oS.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                Try
                    ' The transaction wraps only saving the audit entry, because the delete has
                    ' already executed.
                    Me._Transaccion.BeginTransaction()
                    If Not Me._Bitacora.Guardar Then
                        Throw New Exception(Me._Bitacora.MSG_Error)
                    End If
                    Me._Transaccion.Commit()
                Catch ex As System.Exception
                    ' A rollback failure is ignored, and any audit error is swallowed here, not
                    ' copied to _MsgError.
                    Try
                        Me._Transaccion.Rollback()
                    Catch
                    End Try
                End Try
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "Remove")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads one currency by company and Moneda_Id. On a hit it replaces _Data with the result and
    ''' loads _Cols. On a miss it returns False with "No hay datos", sets _Eof and reinitializes
    ''' _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Simbolo"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Local"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Activa"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Codigo_Interfaz"))

            oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", "A", True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Moneda_Id))
            If oS.Open Then
                If oS.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the new result must be the only table.
                    ' Clear runs before the add for that.
                    Me.Clear()
                    _Data.Tables.Add(oS.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "ListKey")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Grid listing with display aliases Id, Nombre and Símbolo, always restricted to Param.Empresa
    ''' and ordered by name. TipoFiltro picks at most one extra condition; any other value lists the
    ''' whole company.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id", "Id"))

            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre", "Nombre"))

            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Simbolo", "Símbolo"))

            oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", "A", True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                ' The Nombre filter uses the En operator with a set built from Param.Nombre, not
                ' an equality test.
                oS.Where(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"), _Operador_Log.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                oS.Where(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            ElseIf TParam.Activo = Param.TipoFiltro Then
                oS.Where(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Activa"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Activo))
            End If

            oS.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            ' An empty result still returns True. _Eof tells the caller there were no rows: with 0
            ' rows, 0 <= 0 makes _Eof True.
            If oS.Open Then
                _Eof = oS.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(oS.Data)
                _MsgError = ""
                ' Grid rows are not loaded into the record, so _Cols is reset instead of pointing
                ' at a row.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "List")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the same query as List but maps each row into a new TRegMoneda holding only
    ''' Moneda_Id, Nombre and Simbolo. A query failure is thrown into the Catch, so the caller
    ''' receives Nothing, not an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)
        Try
            Dim oLista As New List(Of WELVAVEX.AccesoTablas.TRegMoneda)
            Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id", "Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre", "Nombre"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Simbolo", "Símbolo"))
            oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", "A", True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                oS.Where(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"), _Operador_Log.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                oS.Where(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            ElseIf TParam.Activo = Param.TipoFiltro Then
                oS.Where(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Activa"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Activo))
            End If

            oS.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            If oS.Open Then
                ' CStr on a DBNull name or symbol throws InvalidCastException. That also ends in
                ' the Catch and returns Nothing, not a partial list.
                oLista = (From A In oS.Data.Rows
                          Select New WELVAVEX.AccesoTablas.TRegMoneda With {.Moneda_Id = CInt(A("Id")),
                                  .Nombre = CStr(A("Nombre")),
                          .Simbolo = CStr(A("Símbolo"))}).ToList
            Else
                Throw New Exception(oS.MSG_Error)
            End If
            Return oLista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the company's currencies whose Moneda_Local is False, as Id and Nombre only.
    ''' TipoFiltro is ignored and no order is applied. An empty result gives an empty list; a
    ''' failure gives Nothing.
    ''' </summary>
    Public Function ListNoLocal(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Dim oLista As New List(Of WELVAVEX.AccesoTablas.TRegMoneda)
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id", "Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre", "Nombre"))
            oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", "A", True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Local"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(False))

            If oS.Open Then
                oLista = (From A In oS.Data.Rows
                          Select New WELVAVEX.AccesoTablas.TRegMoneda With {.Moneda_Id = CInt(A("Id")),
                                  .Nombre = CStr(A("Nombre"))}).ToList
            Else
                Throw New Exception(oS.MSG_Error)
            End If
            Return oLista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the company's local currency into _Cols. Only Emp_Id is needed as input. If several
    ''' rows are flagged local, Record_Load takes the first one returned.
    ''' </summary>
    Public Function ListBase() As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Simbolo"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Local"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Activa"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Codigo_Interfaz"))

            oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", "A", True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Local"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(True))
            If oS.Open Then
                If oS.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(oS.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "ListBase")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters by company and Moneda_Id, exactly as ListKey does, with no condition on
    ''' Moneda_Local.
    ''' </summary>
    Public Function ListExtranjera() As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Simbolo"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Local"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Activa"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Codigo_Interfaz"))

            oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", "A", True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Moneda_Id))
            If oS.Open Then
                If oS.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(oS.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "ListExtranjera")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Grid listing like List but limited to non-local currencies. Only the Nombre and Id filters
    ''' apply; any other TipoFiltro lists all of the company's non-local currencies.
    ''' </summary>
    Public Function Lista_Monedas_Extranjeras(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id", "Id"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre", "Nombre"))
            oS.Selected(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Simbolo", "Símbolo"))
            oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", "A", True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Local"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(False))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                oS.Where(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"), _Operador_Log.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                oS.Where(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            End If

            oS.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Moneda_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            If oS.Open Then
                _Eof = oS.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(oS.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' The failure is logged under the source label "List".
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "List")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes the keyed currency the company's only local one. It clears the flag everywhere unless
    ''' this record already is the local one, then sets it on the key. It does not touch the other
    ''' columns or Moneda_Fec_Actualizacion.
    ''' </summary>
    Public Function Establecer_Moneda_Local() As Boolean
        Try
            ' Existe_Moneda_Local with a nonzero Moneda_Id ignores this record's own local flag.
            ' For id 4 with local row 4 it returns False and the clear is skipped; with local row
            ' 2 it returns True.
            If Existe_Moneda_Local() = True Then
                If Not Eliminar_Moneda_Local_Actual() Then
                    Return False
                End If
            End If
            ' This runs after the clear, so the record ends as the single row with Moneda_Local
            ' set, unless the clear failed and the method returned early.
            Dim oS As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            oS.Table = "Moneda"
            oS.SetValue("Moneda_Local", New WELVAVEX.AccesoDatos.TValue(True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Moneda_Id))
            If oS.Execute Then
                Return True
            Else
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Assumes at least one row in _Data.Tables(0); callers check RowCount first. Nulls in name,
    ''' symbol, interface code and flags fall back to "" or False.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Emp_Id and Moneda_Id go through CInt without a null check, so a NULL key column throws.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Moneda_Id = CInt(.Item("Moneda_Id"))
            ' IIf evaluates both branches and returns Object, and the result is assigned by
            ' implicit conversion. Both branches here are safe to evaluate.
            _Cols.Nombre = IIf(IsDBNull(.Item("Moneda_Nombre")) = False, .Item("Moneda_Nombre"), "")
            _Cols.Simbolo = IIf(IsDBNull(.Item("Moneda_Simbolo")) = False, .Item("Moneda_Simbolo"), "")
            _Cols.Local = IIf(IsDBNull(.Item("Moneda_Local")) = False, .Item("Moneda_Local"), False)
            _Cols.Activa = IIf(IsDBNull(.Item("Moneda_Activa")) = False, .Item("Moneda_Activa"), False)
            _Cols.Codigo_Interfaz = IIf(IsDBNull(.Item("Codigo_Interfaz")) = False, .Item("Codigo_Interfaz"), "")
        End With
    End Sub
    ''' <summary>
    ''' Next id is the highest Moneda_Id of the company plus one, so ids are numbered per company.
    ''' With a maximum of 7 it returns 8. It returns 1 when the company has no currencies (MAX is
    ''' NULL), and throws with the query's error when the query fails.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
        oS.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Moneda_id"), "Maximo"))
        oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", "A", True))
        oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        If oS.Open Then
            ' An aggregate query without grouping returns one row even for an empty company, so
            ' Rows(0) exists and MAX comes back as DBNull.
            If IsDBNull(oS.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return oS.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(oS.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Assigns the next per-company id, writes it into _Cols, then inserts every column and stamps
    ''' Moneda_Fec_Actualizacion with the local Now. After success the caller can read the new id
    ''' from Col.
    ''' </summary>
    Private Function Insertar_Moneda() As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            oS.Table = "Moneda"
            ' Set before the values are added so the insert carries the new id. It stays in _Cols
            ' even if the insert then fails, and an exception from GetNext_Identity lands in this
            ' Catch and returns False.
            _Cols.Moneda_Id = GetNext_Identity()
            oS.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oS.Into("Moneda_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Moneda_Id))
            oS.Into("Moneda_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            oS.Into("Moneda_Simbolo", New WELVAVEX.AccesoDatos.TValue(_Cols.Simbolo))
            oS.Into("Moneda_Local", New WELVAVEX.AccesoDatos.TValue(_Cols.Local))
            oS.Into("Moneda_Activa", New WELVAVEX.AccesoDatos.TValue(_Cols.Activa))
            oS.Into("Moneda_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            oS.Into("Codigo_Interfaz", New WELVAVEX.AccesoDatos.TValue(_Cols.Codigo_Interfaz))
            If oS.Execute = True Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "Insertar_Moneda")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates every editable column of the keyed row and refreshes Moneda_Fec_Actualizacion.
    ''' Emp_Id and Moneda_Id only select the row and are never changed.
    ''' </summary>
    Private Function Modificar_Moneda() As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            oS.Table = "Moneda"
            oS.SetValue("Moneda_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            oS.SetValue("Moneda_Simbolo", New WELVAVEX.AccesoDatos.TValue(_Cols.Simbolo))
            oS.SetValue("Moneda_Local", New WELVAVEX.AccesoDatos.TValue(_Cols.Local))
            oS.SetValue("Moneda_Activa", New WELVAVEX.AccesoDatos.TValue(_Cols.Activa))
            oS.SetValue("Moneda_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            oS.SetValue("Codigo_Interfaz", New WELVAVEX.AccesoDatos.TValue(_Cols.Codigo_Interfaz))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Moneda_Id))
            If oS.Execute = True Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "Modificar_Moneda")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the company has a local currency that is not the current record. With
    ''' Moneda_Id 0, as before an insert, any local row counts. A query failure or exception returns
    ''' False with _MsgError set, so callers treat that like "no local currency".
    ''' </summary>
    Private Function Existe_Moneda_Local() As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            oS.Selected(New WELVAVEX.AccesoDatos.TField("Moneda_Id"))
            oS.From(New WELVAVEX.AccesoDatos.TFrom("Moneda", True))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Moneda_Local"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(True))
            If oS.Open Then
                If oS.RowCount > 0 Then
                    If _Cols.Moneda_Id <> 0 Then
                        ' Only the first local row is compared. For current id 3, a first row of 3
                        ' gives False and a first row of 5 gives True.
                        Return Not (oS.Data.Rows(0)("Moneda_Id") = _Cols.Moneda_Id)
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oS.MSG_Error, "Existe_Moneda_Local")
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets Moneda_Local to False on every currency of the company, since the only filter is
    ''' Emp_Id. Rows are cleared, not deleted. Failures set _MsgError without calling Save_Msg.
    ''' </summary>
    Private Function Eliminar_Moneda_Local_Actual() As Boolean
        Try
            Dim oS As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            oS.Table = "Moneda"
            oS.SetValue("Moneda_Local", New WELVAVEX.AccesoDatos.TValue(False))
            oS.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), _Operador_Log.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If oS.Execute Then
                Return True
            Else
                _MsgError = oS.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
