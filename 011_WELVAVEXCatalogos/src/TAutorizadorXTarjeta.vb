' Maintains the Autorizador_X_Tarjeta rows that link an authorizer to a card within a company.
' Each row carries several AxT_ amount columns and a display order. Every operation reads its keys
' and values from Col (_Cols), the one record all methods share, and builds its SQL with the
' TQuery, TInsert, TUpdate and TDelete builders on the inherited transaction's connection. Lookups
' load their results into the inherited _Data table and set _Eof and _MsgError, which later calls
' such as Remove and Buscar_Vecino read to tell a missing row from a failed query. Subir_Nivel and
' Bajar_Nivel swap AxT_Orden between the current pair and its neighbour on the same card, and
' failures are logged through Save_Msg and reported as a False or Nothing result with the text in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Overrides the TManagerTable members Insert, Modify, Remove, ListKey, List, Record_Load and
''' GetNext_Identity, and adds list and ordering methods specific to this table.
''' </summary>
Public Class TAutorizadorXTarjeta
    Inherits TManagerTable

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub

    ''' <summary>
    ''' Working record: callers set Emp_Id, Autorizador_Id and Tarjeta_Id before calling a method,
    ''' and ListKey and Record_Load overwrite it with the stored row.
    ''' </summary>
    Private _Cols As New TRegAutorizadorXTarjeta
    ''' <summary>
    ''' Audit log used only by Remove, which sets its Concepto to this class's type name before
    ''' adding an entry.
    ''' </summary>
    Private _Bitacora As New WELVAVEX.BITACORASQL.TBitacoraSQL

    Public Property Col() As TRegAutorizadorXTarjeta
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAutorizadorXTarjeta)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when no row exists yet for this company, authorizer and card. If the query
    ''' cannot be opened it throws with the database error, which Insert reports.
    ''' </summary>
    Private Function ValidarInsert() As Boolean

        'Esta funcion se debe utilizar para poder validar que un dato unico no se 
        'ingrese 2 veces.

        Dim bExists As Boolean

        Dim SelData As New TQuery(_Transaccion.Conexion)

        SelData.Selected(New TField("A", "Autorizador_Id"))
        SelData.From(New TFrom("Autorizador_X_Tarjeta", "A"))
        SelData.Where(New TField("Emp_Id"), "=", New TValue(_Cols.Emp_Id))
        SelData.Where(New TField("Autorizador_Id"), "=", New TValue(_Cols.Autorizador_Id))
        SelData.Where(New TField("Tarjeta_id"), "=", New TValue(_Cols.Tarjeta_Id))

        ' With the query open, a row count of 0 means the key triple is still free; an existing
        ' row for company 1, authorizer 5 and card 3 gives RowCount 1 and so False.
        If SelData.Open Then
            bExists = (SelData.RowCount = 0)
            If Not bExists Then Return False
            Return True
        Else
            Throw New System.Exception(SelData.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Checks for a duplicate key triple first, so a second insert of the same company, authorizer
    ''' and card returns False with a fixed message before any INSERT reaches the database.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If Not ValidarInsert() Then
                _MsgError = "El registro ya se encontraba en la lista."
                Return False
            End If
            ' Consecutivo is not among the columns written here.
            Dim SQL As New TInsert(_Transaccion.Conexion)

            SQL.Table = "Autorizador_X_Tarjeta"
            SQL.Into("Emp_id", New TValue(_Cols.Emp_Id))
            SQL.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
            SQL.Into("Tarjeta_id", New TValue(_Cols.Tarjeta_Id))
            SQL.Into("AxT_Retension", New TValue(_Cols.AxT_Retension))
            SQL.Into("AxT_Comision", New TValue(_Cols.AxT_Comision))
            SQL.Into("AxT_Orden", New TValue(_Cols.AxT_Orden))
            SQL.Into("AxT_RetencionIV", New TValue(_Cols.AxT_RetencionIV))
            SQL.Into("AxT_IVAComision", New TValue(_Cols.AxT_IVAComision))
            ' The update timestamp uses the application's clock (Now), whereas Modificar_Orden and
            ' the order swaps pass Getdate() so the database evaluates it.
            SQL.Into("AxT_Fec_Actualizacion", New TValue(Now))

            If SQL.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Insert")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates only the value columns and the timestamp; the three key columns appear solely in the
    ''' Where, so Modify cannot move a pair to another company, authorizer or card.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Autorizador_X_Tarjeta"

            Sql.SetValue("AxT_Retension", New TValue(_Cols.AxT_Retension))
            Sql.SetValue("AxT_Comision", New TValue(_Cols.AxT_Comision))
            Sql.SetValue("AxT_Orden", New TValue(_Cols.AxT_Orden))
            Sql.SetValue("AxT_RetencionIV", New TValue(_Cols.AxT_RetencionIV))
            Sql.SetValue("AxT_IVAComision", New TValue(_Cols.AxT_IVAComision))
            Sql.SetValue("AxT_Fec_Actualizacion", New TValue(Now))

            Sql.Where(New TField("Emp_Id"), "=", New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Autorizador_Id"), "=", New TValue(_Cols.Autorizador_Id))
            Sql.Where(New TField("Tarjeta_id"), "=", New TValue(_Cols.Tarjeta_Id))

            If Sql.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the current pair only when no Ticket_Forma_Pago or Factura_Forma_Pago row with
    ''' Tipo_Id 2 references the same company, card and authorizer; each blocking check and each
    ''' failed query throws into the Catch, which logs it and returns False.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            _Bitacora.Concepto = Me.GetType.Name

            Dim xSQL As New TQuery(_Transaccion.Conexion)

            xSQL.Selected(New TField("A", "Emp_Id"))
            xSQL.From(New TFrom("Ticket_Forma_Pago", "A"))
            xSQL.Where(New TField("Emp_Id"), "=", New TValue(_Cols.Emp_Id))
            xSQL.Where(New TField("Tipo_Id"), "=", New TValue(2))
            xSQL.Where(New TField("Tarjeta_Id"), "=", New TValue(_Cols.Tarjeta_Id))
            xSQL.Where(New TField("Autorizador_Id"), "=", New TValue(_Cols.Autorizador_Id))

            If xSQL.Open Then
                If xSQL.RowCount > 0 Then
                    Throw New System.Exception("No se puede eliminar el autorizador y tarjeta ya que tiene transacciones relacionadas")
                End If

                ' The builder is reset with Clear and rebuilt in full, so the second check does
                ' not keep the first table or its filters.
                xSQL.Clear()
                xSQL.Selected(New TField("A", "Emp_Id"))
                xSQL.From(New TFrom("Factura_Forma_Pago", "A"))
                xSQL.Where(New TField("Emp_Id"), "=", New TValue(_Cols.Emp_Id))
                xSQL.Where(New TField("Tipo_Id"), "=", New TValue(2))
                xSQL.Where(New TField("Tarjeta_Id"), "=", New TValue(_Cols.Tarjeta_Id))
                xSQL.Where(New TField("Autorizador_Id"), "=", New TValue(_Cols.Autorizador_Id))
                If xSQL.Open Then
                    If xSQL.RowCount > 0 Then
                        Throw New System.Exception("No se puede eliminar el autorizador y tarjeta ya que tiene transacciones relacionadas")
                    End If
                Else
                    Throw New System.Exception(xSQL.MSG_Error)
                End If
            Else
                Throw New System.Exception(xSQL.MSG_Error)
            End If

            ' ListKey reloads Col from the table so Consecutivo is current for the deletion log
            ' below; resetting _Eof first lets a failed query (ListKey False, _Eof still False)
            ' abort, while a missing row (_Eof True) falls through to a delete that matches
            ' nothing.
            _Eof = False
            If Not ListKey() AndAlso Not _Eof Then Throw New System.Exception(_MsgError)

            Dim SQL As New TDelete(_Transaccion.Conexion)

            SQL.Table = "Autorizador_X_Tarjeta"
            SQL.Where(New TField("Emp_Id"), "=", New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Autorizador_Id"), "=", New TValue(_Cols.Autorizador_Id))
            SQL.Where(New TField("Tarjeta_Id"), "=", New TValue(_Cols.Tarjeta_Id))

            If SQL.Execute Then

                ' Audit entries are written only when a row was actually deleted; with zero rows
                ' affected the method still returns True.
                If SQL.RowAfected > 0 Then

                    _Bitacora.Add("Autorizador_X_Tarjeta", SQL.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                    _Bitacora.Guardar()

                    ' Records the table name and the deleted row's Consecutivo in TBitTablaBorrar;
                    ' if that insert fails it throws, so Remove returns False.
                    Dim Sec As New TBitTablaBorrar(_Transaccion.Conexion)

                    With Sec

                        .Col.Tabla_Nombre = "Autorizador_X_Tarjeta"
                        .Col.Consecutivo = _Cols.Consecutivo

                        If Not .Insert Then
                            Throw New System.Exception(.MSG_Error)
                        End If

                    End With

                End If

                Return True
            Else
                Throw New System.Exception(SQL.MSG_Error)
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Finds the single row for Col's key triple. On a hit it replaces _Data with the result and
    ''' Record_Load copies row 0 into Col; on a miss it sets _Eof and the message "No hay datos" and
    ''' re-initializes Col, so callers that need the keys again must restore them, as Buscar_Vecino
    ''' does.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim SelData As New TQuery(_Transaccion.Conexion)

            ' Record_Load reads these columns by name, so this column list and Record_Load must
            ' change together.
            SelData.Selected(New TField("A", "Consecutivo"))
            SelData.Selected(New TField("A", "Emp_Id"))
            SelData.Selected(New TField("A", "Autorizador_Id"))
            SelData.Selected(New TField("A", "Tarjeta_id"))
            SelData.Selected(New TField("A", "AxT_Retension"))
            SelData.Selected(New TField("A", "AxT_Comision"))
            SelData.Selected(New TField("A", "AxT_Orden"))
            SelData.Selected(New TField("A", "AxT_RetencionIV"))

            SelData.From(New TFrom("Autorizador_X_Tarjeta", "A"))
            SelData.Where(New TField("Emp_Id"), "=", New TValue(_Cols.Emp_Id))
            SelData.Where(New TField("Autorizador_Id"), "=", New TValue(_Cols.Autorizador_Id))
            SelData.Where(New TField("Tarjeta_id"), "=", New TValue(_Cols.Tarjeta_Id))

            If SelData.Open Then

                If SelData.RowCount > 0 Then
                    _Eof = False
                    Call Clear()
                    _Data.Tables.Add(SelData.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else

                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SelData.MSG_Error, "ListKey")
                _MsgError = SelData.MSG_Error
                Return False

            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins each pair with its Autorizador_Tarjeta row on company and authorizer to add the
    ''' authorizer's name, filtered to company Param.Empresa and card Param.Id. Results stay in
    ''' _Data; an empty result still returns True with _Eof set, and Col is re-initialized rather
    ''' than loaded.
    ''' </summary>
    Public Overloads Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim SelData As New TQuery(_Transaccion.Conexion)

            ' Here Id is the Consecutivo of the Autorizador_Tarjeta row (alias B), not of the
            ' pair; ListTodos takes it from the pair table instead.
            SelData.Selected(New TField("B", "Consecutivo", "Id"))
            SelData.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            SelData.Selected(New TField("A", "Tarjeta_id", "Tarjeta_Id"))
            SelData.Selected(New TField("A", "Autorizador_Id", "Autorizador_Id"))
            SelData.Selected(New TField("B", "Autorizador_Nombre", "Autorizador_Nombre"))
            SelData.Selected(New TField("A", "AxT_Comision", "Comision"))
            SelData.Selected(New TField("A", "AxT_Retension", "Retension"))
            SelData.Selected(New TField("A", "AxT_Orden", "Orden"))
            SelData.Selected(New TField("A", "AxT_RetencionIV", "RetencionIV"))

            SelData.From(New TFrom("Autorizador_X_Tarjeta", "A"))
            SelData.From(New TFrom("Autorizador_Tarjeta", "B"))

            SelData.Where(New TField("A", "Emp_Id"), "=", New TField("B", "Emp_Id"))
            SelData.Where(New TField("A", "Autorizador_id"), "=", New TField("B", "Autorizador_id"))

            SelData.Where(New TField("A", "Emp_Id"), "=", New TValue(Param.Empresa))
            SelData.Where(New TField("A", "Tarjeta_id"), "=", New TValue(Param.Id))
            SelData.OrdenBy(New TField("A", "Tarjeta_id"))

            If SelData.Open Then
                _Eof = (SelData.RowCount <= 0)
                Call Clear()
                _Data.Tables.Add(SelData.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SelData.MSG_Error, "List")
                _MsgError = SelData.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Runs the same query as List, adding IVAComision and leaving out Emp_Id, but returns the rows
    ''' as new TRegAutorizadorXTarjeta objects and does not touch _Data, _Eof or Col. Returns an
    ''' empty list when nothing matches and Nothing when the query or any row mapping throws.
    ''' </summary>
    Public Overloads Function Lista(ByVal Param As ParamFilter) As List(Of TRegAutorizadorXTarjeta)
        Try

            Dim SelData As New TQuery(_Transaccion.Conexion)
            Dim Resultado As New List(Of TRegAutorizadorXTarjeta)

            SelData.Selected(New TField("B", "Consecutivo", "Id"))
            SelData.Selected(New TField("A", "Tarjeta_id", "Tarjeta_Id"))
            SelData.Selected(New TField("A", "Autorizador_Id", "Autorizador_Id"))
            SelData.Selected(New TField("B", "Autorizador_Nombre", "Autorizador_Nombre"))
            SelData.Selected(New TField("A", "AxT_Comision", "Comision"))
            SelData.Selected(New TField("A", "AxT_Retension", "Retension"))
            SelData.Selected(New TField("A", "AxT_Orden", "Orden"))
            SelData.Selected(New TField("A", "AxT_RetencionIV", "RetencionIV"))
            SelData.Selected(New TField("A", "AxT_IVAComision", "IVAComision"))

            SelData.From(New TFrom("Autorizador_X_Tarjeta", "A"))
            SelData.From(New TFrom("Autorizador_Tarjeta", "B"))

            SelData.Where(New TField("A", "Emp_Id"), "=", New TField("B", "Emp_Id"))
            SelData.Where(New TField("A", "Autorizador_id"), "=", New TField("B", "Autorizador_id"))

            SelData.Where(New TField("A", "Emp_Id"), "=", New TValue(Param.Empresa))
            SelData.Where(New TField("A", "Tarjeta_id"), "=", New TValue(Param.Id))
            SelData.OrdenBy(New TField("A", "Tarjeta_id"))

            If SelData.Open Then

                ' Each row is read by the aliases given in Selected, so renaming an alias there
                ' needs the same change here; Emp_Id is not selected and is not set on these
                ' objects.
                Resultado = (From A In SelData.Data.Rows Select New TRegAutorizadorXTarjeta With {
                             .Consecutivo = A("Id"),
                             .Tarjeta_Id = A("Tarjeta_Id"),
                             .Autorizador_Id = A("Autorizador_Id"),
                             .Autorizador_Nombre = A("Autorizador_Nombre"),
                             .AxT_Comision = A("Comision"),
                             .AxT_Retension = A("Retension"),
                             .AxT_Orden = A("Orden"),
                             .AxT_RetencionIV = A("RetencionIV"),
                             .AxT_IVAComision = A("IVAComision")
                         }).ToList

            Else
                Throw New System.Exception(SelData.MSG_Error)
            End If

            Return Resultado

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Lists every pair of company Param.Empresa across all cards, adding the card name from
    ''' Tarjeta (alias C) and the authorizer name, ordered by authorizer and then card. Param.Id is
    ''' not used. Results and failures are handled as in Lista.
    ''' </summary>
    Public Overloads Function ListTodos(ByVal Param As ParamFilter) As List(Of TRegAutorizadorXTarjeta)
        Try

            Dim SelData As New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegAutorizadorXTarjeta)

            ' Here Id is the pair's own Consecutivo.
            SelData.Selected(New TField("A", "Consecutivo", "Id"))
            SelData.Selected(New TField("A", "Tarjeta_id", "Tarjeta_Id"))
            SelData.Selected(New TField("A", "Autorizador_Id", "Autorizador_Id"))
            SelData.Selected(New TField("B", "Autorizador_Nombre", "Autorizador_Nombre"))
            SelData.Selected(New TField("C", "Tarjeta_Nombre", "Tarjeta_Nombre"))
            SelData.Selected(New TField("A", "AxT_Comision", "Comision"))
            SelData.Selected(New TField("A", "AxT_Retension", "Retension"))
            SelData.Selected(New TField("A", "AxT_Orden", "Orden"))
            SelData.Selected(New TField("A", "AxT_RetencionIV", "RetencionIV"))
            SelData.Selected(New TField("A", "AxT_IVAComision", "IVAComision"))


            SelData.From(New TFrom("Autorizador_X_Tarjeta", "A"))
            SelData.From(New TFrom("Autorizador_Tarjeta", "B"))
            SelData.From(New TFrom("Tarjeta", "C"))

            SelData.Where(New TField("A", "Emp_Id"), "=", New TField("B", "Emp_Id"))
            SelData.Where(New TField("A", "Autorizador_id"), "=", New TField("B", "Autorizador_id"))

            SelData.Where(New TField("A", "Emp_Id"), "=", New TField("C", "Emp_Id"))
            SelData.Where(New TField("A", "Tarjeta_Id"), "=", New TField("C", "Tarjeta_Id"))

            SelData.Where(New TField("A", "Emp_Id"), "=", New TValue(Param.Empresa))
            SelData.OrdenBy(New TField("A", "Autorizador_Id"))
            SelData.OrdenBy(New TField("A", "Tarjeta_id"))

            If SelData.Open Then

                Lista = (From A In SelData.Data.Rows Select New TRegAutorizadorXTarjeta With {
                             .Consecutivo = A("Id"),
                             .Tarjeta_Id = A("Tarjeta_Id"),
                             .Autorizador_Id = A("Autorizador_Id"),
                             .Autorizador_Nombre = A("Autorizador_Nombre"),
                             .Tarjeta_Nombre = A("Tarjeta_Nombre"),
                             .AxT_Comision = A("Comision"),
                             .AxT_Retension = A("Retension"),
                             .AxT_Orden = A("Orden"),
                             .AxT_RetencionIV = A("RetencionIV"),
                             .AxT_IVAComision = A("IVAComision")
                         }).ToList

            Else
                Throw New System.Exception(SelData.MSG_Error)
            End If

            Return Lista

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Finds the pair on Col's company and card whose AxT_Orden equals pOrden, whatever its
    ''' authorizer. A hit replaces _Data with that row and returns a new record holding only
    ''' Tarjeta_Id, AxT_Orden and Autorizador_Id, without calling Record_Load. A miss or a failure
    ''' returns an empty new record, never Nothing, so callers tell the cases apart through _Eof and
    ''' _MsgError.
    ''' </summary>
    Public Function ListKeyXOrden(ByVal pOrden As Integer) As TRegAutorizadorXTarjeta

        Dim Resultado As New TRegAutorizadorXTarjeta

        Try

            Dim SelData As New TQuery(_Transaccion.Conexion)

            SelData.Selected(New TField("A", "Emp_Id"))
            SelData.Selected(New TField("A", "Tarjeta_id"))
            SelData.Selected(New TField("A", "AxT_Orden"))
            SelData.Selected(New TField("A", "Autorizador_Id"))

            SelData.From(New TFrom("Autorizador_X_Tarjeta", "A"))

            SelData.Where(New TField("A", "Emp_Id"), "=", New TValue(_Cols.Emp_Id))
            SelData.Where(New TField("A", "AxT_Orden"), "=", New TValue(pOrden))
            SelData.Where(New TField("A", "Tarjeta_id"), "=", New TValue(_Cols.Tarjeta_Id))

            If SelData.Open Then

                If SelData.RowCount > 0 Then

                    _Eof = False
                    Call Clear()
                    _Data.Tables.Add(SelData.Data)

                    With _Data.Tables(0).Rows(0)
                        Resultado.Tarjeta_Id = CInt(.Item("Tarjeta_id"))
                        Resultado.AxT_Orden = CInt(.Item("AxT_Orden"))
                        Resultado.Autorizador_Id = CInt(.Item("Autorizador_Id"))
                    End With

                    Return Resultado

                Else

                    ' A miss also re-initializes Col, which is why Buscar_Vecino saves and
                    ' restores the keys around this call.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return Resultado

                End If

            Else

                ' A failed query leaves _Eof unchanged, so Buscar_Vecino sets _Eof to False
                ' beforehand and treats a non-empty _MsgError as the failure.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SelData.MSG_Error, "ListKeyXOrden")
                _MsgError = SelData.MSG_Error
                Return Resultado

            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Resultado
        End Try
    End Function

    ''' <summary>
    ''' Sets AxT_Orden to pOrdenActual on the neighbour identified by pId's card and authorizer
    ''' within Col's company. Getdate() is passed as a field so the database evaluates the
    ''' timestamp. Errors are logged and left in _MsgError for the caller to rethrow.
    ''' </summary>
    Private Function Modificar_Orden(ByVal pOrdenActual As Integer, ByVal pId As TRegAutorizadorXTarjeta) As Boolean

        Try

            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Autorizador_X_Tarjeta"
            Sql.SetValue("AxT_Orden", New TValue(pOrdenActual))
            Sql.SetValue("AxT_Fec_Actualizacion", New TField("Getdate()"))

            Sql.Where(New TField("Emp_Id"), "=", New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Tarjeta_id"), "=", New TValue(pId.Tarjeta_Id))
            Sql.Where(New TField("Autorizador_Id"), "=", New TValue(pId.Autorizador_Id))

            If Not Sql.Execute Then Throw New System.Exception(Sql.MSG_Error)

            Return True

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modificar_Orden")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up the pair holding pOrden. When no pair holds it, Col is reloaded and False is
    ''' returned, so the caller moves nothing; a failed query throws.
    ''' </summary>
    Private Function Buscar_Vecino(ByVal pOrden As Integer, ByRef pVecino As TRegAutorizadorXTarjeta) As Boolean
        ' Col's keys are copied first because ListKeyXOrden re-initializes Col on a miss.
        Dim Emp_Id As Integer = _Cols.Emp_Id
        Dim Autorizador_Id As Integer = _Cols.Autorizador_Id
        Dim Tarjeta_Id As Integer = _Cols.Tarjeta_Id
        ' Clearing both flags lets the three outcomes be told apart afterwards: a hit (_Eof False,
        ' no message), a miss (_Eof True) and a query failure (_Eof False, message set).
        _Eof = False
        _MsgError = ""
        pVecino = ListKeyXOrden(pOrden)
        If Not _Eof Then
            If _MsgError <> "" Then Throw New System.Exception(_MsgError)
            Return True
        End If
        _Cols.Emp_Id = Emp_Id
        _Cols.Autorizador_Id = Autorizador_Id
        _Cols.Tarjeta_Id = Tarjeta_Id
        ' Reloads Col with the restored keys, so the caller sees the current pair's stored values
        ' again.
        ListKey()
        Return False
    End Function

    ''' <summary>
    ''' Moves the current pair up one place on its card by swapping AxT_Orden with the pair just
    ''' before it. For example, with pair X at order 3 and pair Y at 2 on the same card, X is set to
    ''' 2 and then Y to 3. At order 1 no pair holds 0, so nothing changes and True is returned;
    ''' False comes only from a missing pair or a failed step.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean

        Try

            ' ListKey first reloads AxT_Orden from the table, so the swap uses the stored order
            ' rather than whatever Col held.
            If Not ListKey() Then Return False

            Dim Orden As Integer = _Cols.AxT_Orden
            Dim Orden_Ant As Integer = Orden - 1

            Dim IdAnterior As TRegAutorizadorXTarjeta = Nothing
            If Not Buscar_Vecino(Orden_Ant, IdAnterior) Then Return True

            'modificar el orden del registro solicitado
            Dim Sql1 As New TUpdate(_Transaccion.Conexion)

            Sql1.Table = "Autorizador_X_Tarjeta"
            Sql1.SetValue("AxT_Orden", New TValue(Orden_Ant))
            Sql1.SetValue("AxT_Fec_Actualizacion", New TField("Getdate()"))

            Sql1.Where(New TField("Emp_id"), "=", New TValue(_Cols.Emp_Id))
            Sql1.Where(New TField("Autorizador_Id"), "=", New TValue(_Cols.Autorizador_Id))
            Sql1.Where(New TField("Tarjeta_id"), "=", New TValue(_Cols.Tarjeta_Id))

            If Not Sql1.Execute Then Throw New System.Exception(Sql1.MSG_Error)

            'modificar el orden del registro anterior
            If Not Modificar_Orden(Orden, IdAnterior) Then Throw New System.Exception(_MsgError)

            Return True

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Mirror of Subir_Nivel using order + 1: pair X at 3 and pair Y at 4 become 4 and 3. When X
    ''' already has the highest order, no pair holds the next number, so the method returns True
    ''' without changes.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean

        Try

            If Not ListKey() Then Return False

            Dim Orden As Integer = _Cols.AxT_Orden
            Dim Orden_Sig As Integer = Orden + 1

            Dim IdSiguiente As TRegAutorizadorXTarjeta = Nothing
            ' The neighbour is looked up before any update, so a miss or a failed lookup leaves
            ' both rows as they were.
            If Not Buscar_Vecino(Orden_Sig, IdSiguiente) Then Return True

            'modificar el orden del registro solicitado
            Dim Sql1 As New TUpdate(_Transaccion.Conexion)

            Sql1.Table = "Autorizador_X_Tarjeta"
            Sql1.SetValue("AxT_Orden", New TValue(Orden_Sig))
            Sql1.SetValue("AxT_Fec_Actualizacion", New TField("Getdate()"))

            Sql1.Where(New TField("Emp_id"), "=", New TValue(_Cols.Emp_Id))
            Sql1.Where(New TField("Autorizador_Id"), "=", New TValue(_Cols.Autorizador_Id))
            Sql1.Where(New TField("Tarjeta_id"), "=", New TValue(_Cols.Tarjeta_Id))

            If Not Sql1.Execute Then Throw New System.Exception(Sql1.MSG_Error)

            'modificar el orden del registro siguiente
            If Not Modificar_Orden(Orden, IdSiguiente) Then Throw New System.Exception(_MsgError)

            Return True

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Re-initializes Col and then copies row 0 of _Data into it; ListKey calls it only after
    ''' replacing _Data with a non-empty result. AxT_IVAComision is not read here because ListKey
    ''' does not select it.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Consecutivo = CInt(.Item("Consecutivo"))
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Autorizador_Id = CInt(.Item("Autorizador_Id"))
            _Cols.Tarjeta_Id = CInt(IIf(Not IsDBNull(.Item("Tarjeta_id")), .Item("Tarjeta_id"), ""))
            _Cols.AxT_Retension = CDec(.Item("AxT_Retension"))
            _Cols.AxT_Comision = CDec(.Item("AxT_Comision"))
            _Cols.AxT_Orden = CInt(.Item("AxT_Orden"))
            _Cols.AxT_RetencionIV = CDec(.Item("AxT_RetencionIV"))
        End With

    End Sub

    ''' <summary>
    ''' Returns the fixed value 1; no method in this class uses it to assign Consecutivo.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
