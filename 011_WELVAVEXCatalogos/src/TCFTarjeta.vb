' Reads and updates cards in Cliente_Frecuente_Tarjeta, joined where needed to Cliente_Frecuente
' for the plan's point settings. The current record lives in _Cols, and result sets go into the
' inherited _Data after Clear(). ListKey and ListKeyTarjeta load one card by key and copy its
' first row into _Cols through Record_Load. List and ListTarjeta leave a grid-ready table in _Data
' and reset _Cols. Modify writes _Cols back only after Cliente_Tiene_Tarjeta finds no other card
' in the plan already tied to the same client. Failures are reported through the Boolean result,
' _MsgError and Save_Msg rather than by throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TCFTarjeta
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the card being read or written. Emp_Id, CF_Id and CF_Tarjeta_Id must be filled before
    ''' ListKey, ListKeyTarjeta or Modify, because they become the WHERE values.
    ''' </summary>
    Private _Cols As TRegCFTarjeta
    Public Property Col() As TRegCFTarjeta
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCFTarjeta)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The base class receives the connection, and every query here is built on
    ''' _Transaccion.Conexion. _Cols is created at once, so callers can set key fields before the
    ''' first load.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.new(pConexion)
        _Cols = New TRegCFTarjeta

    End Sub

    Public Overrides Function Insert() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Updates the client link, state and contact columns of one card matched by its three key
    ''' columns. The four point columns are never written here. Returns False when another card in
    ''' the same plan already has this client, when the update fails, or when an exception occurs.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

           
            ' A True result means a conflict, and Cliente_Tiene_Tarjeta has then already put the
            ' conflicting card number in _MsgError. If the check itself throws or cannot open its
            ' query, it returns False and the update goes ahead.
            If Cliente_Tiene_Tarjeta() = False Then
                Dim Update As New TUpdate(_Transaccion.Conexion)
                Update.Table = "Cliente_Frecuente_Tarjeta"
                Update.SetValue("Cliente_Id", New TValue(_Cols.Cliente_Id))
                Update.SetValue("CF_Tarjeta_Estado", New TValue(_Cols.Tarjeta_Estado))
                Update.SetValue("CF_Tarjeta_Nombre", New TValue(_Cols.Tarjeta_Nombre))
                Update.SetValue("CF_Tarjeta_Cedula", New TValue(_Cols.Tarjeta_Cedula))
                Update.SetValue("CF_Tarjeta_Apdo", New TValue(_Cols.Tarjeta_Apdo))
                Update.SetValue("CF_Tarjeta_Direccion", New TValue(_Cols.Tarjeta_Direccion))
                Update.SetValue("CF_Tarjeta_Email", New TValue(_Cols.Tarjeta_Email))
                Update.SetValue("CF_Tarjeta_Celular", New TValue(_Cols.Tarjeta_Celular))
                Update.SetValue("CF_Tarjeta_Fax", New TValue(_Cols.Tarjeta_Fax))
                Update.SetValue("CF_Tarjeta_Telefono", New TValue(_Cols.Tarjeta_Telefono))
                ' The timestamp comes from the application machine's clock, not from the database
                ' server.
                Update.SetValue("CF_Tarjeta_Fec_Actualizacion", New TValue(Now))
                ' The three key conditions limit the update to the single card described by _Cols.
                Update.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                Update.Where(New TField("CF_Id"), , New TValue(_Cols.CF_Id))
                Update.Where(New TField("CF_Tarjeta_Id"), , New TValue(_Cols.CF_Tarjeta_Id))
                If Update.Execute Then
                    Return True
                Else
                    ' The library's own message is logged and also copied to _MsgError, so the
                    ' caller can show it.
                    Save_Msg(Me, Update.MSG_Error, "Update")
                    _MsgError = Update.MSG_Error
                    Return False
                End If
            Else
                Save_Msg(Me, "Error", "Update")
                ' This prefixes the message left by Cliente_Tiene_Tarjeta. For example, client 15
                ' already on card 123 while card 200 is being saved gives "Error al actualizar: El
                ' cliente ya está ligado a la tarjeta #123 dentro del plan."
                _MsgError = "Error al actualizar: " + _MsgError
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Loads one card together with its plan's minimum amount and point settings, keyed by
    ''' _Cols.Emp_Id and _Cols.CF_Tarjeta_Id. On a hit it replaces _Data and fills _Cols through
    ''' Record_Load. On no rows it returns False with "No hay datos" and an initialized _Cols, but
    ''' the earlier contents of _Data are left in place.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "CF_Id"))
            Query.Selected(New TField("B", "CF_Nombre"))
            Query.Selected(New TField("A", "CF_Tarjeta_Id"))
            Query.Selected(New TField("A", "Cliente_Id"))
            Query.Selected(New TField("A", "CF_Tarjeta_Estado"))

            Query.Selected(New TField("A", "CF_Tarjeta_Nombre"))
            Query.Selected(New TField("A", "CF_Tarjeta_Cedula"))
            Query.Selected(New TField("A", "CF_Tarjeta_Apdo"))
            Query.Selected(New TField("A", "CF_Tarjeta_Direccion"))
            Query.Selected(New TField("A", "CF_Tarjeta_Email"))
            Query.Selected(New TField("A", "CF_Tarjeta_Celular"))
            Query.Selected(New TField("A", "CF_Tarjeta_Fax"))
            Query.Selected(New TField("A", "CF_Tarjeta_Telefono"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Gl_Canjeado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Gl_Ganado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Lc_Canjeado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Lc_Ganado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Fec_Actualizacion"))

            Query.Selected(New TField("B", "CF_Monto_Minimo"))
            Query.Selected(New TField("B", "CF_Punto_Costo"))
            Query.Selected(New TField("B", "CF_Punto_Minimo"))
            Query.Selected(New TField("B", "CF_Punto_Valor"))

            Query.From(New TFrom("Cliente_Frecuente_Tarjeta", "A", True))
            Query.From(New TFrom("Cliente_Frecuente", "B", True))
            Query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "CF_Tarjeta_Id"), , New TValue(_Cols.CF_Tarjeta_Id))
            ' These two comparisons join each card to its plan row through the company and plan
            ' ids. A card whose plan row is missing is reported as not found.
            Query.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "CF_Id"), , New TField("A", "CF_Id"))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes the new result Tables(0), which Record_Load reads.
                    Clear()

                    _Data.Tables.Add(Query.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds the card grid for one company, optionally narrowed by id, name or client according to
    ''' Param.TipoFiltro. It returns True even when nothing matches, so callers must check _Eof.
    ''' _Cols is reset because the caller reads rows from _Data, not from _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            ' Turns the stored state code into a label. EN, CA and IN map to their words, and any
            ' other value, including unknown codes, falls through to "ACTIVA". Example: 'CA'
            ' becomes CAPTURADA, while 'XX' becomes ACTIVA.
            Dim Case1 As New TCase(New TField("A", "CF_Tarjeta_Estado"), New TValue("ACTIVA"), "Estado")
            Case1.AddWhen(New TValue("EN"), New TValue("ENTREGADA"))
            Case1.AddWhen(New TValue("CA"), New TValue("CAPTURADA"))
            Case1.AddWhen(New TValue("IN"), New TValue("INACTIVA"))


            Query.Selected(New TField("A", "CF_Tarjeta_Id", "Id"))
            Query.Selected(New TField("A", "CF_Id", "[CF]"))
            Query.Selected(Case1)
            Query.Selected(New TField("A", "CF_Tarjeta_Cedula", "Identificación"))
            Query.Selected(New TField("A", "CF_Tarjeta_Nombre", "Nombre"))
            Query.Selected(New TField("A", "CF_Tarjeta_Celular", "Célular"))
            Query.Selected(New TField("A", "CF_Tarjeta_Telefono", "Teléfono"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Gl_Canjeado", "PuntosCanjeados"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Gl_Ganado", "PuntosGanados"))

            ' ID1 left-pads the card id with zeros to six characters so the ordering below follows
            ' number order on a text column. '45' becomes '000045' and sorts before '123', which
            ' becomes '000123'. In SQL Server, REPLICATE with a negative count yields NULL, so ids
            ' longer than six give a NULL ID1.
            Query.Selected(New TField("REPLICATE('0', 6 - DATALENGTH(A.CF_Tarjeta_Id)) + A.CF_Tarjeta_Id ID1"))
            Query.From(New TFrom("Cliente_Frecuente_Tarjeta", "A", True))

            Query.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Id Then
                ' The numeric id is turned into text before it is handed to TConjunto as the
                ' filter set.
                Query.Where(New TField("A", "CF_Tarjeta_Id"), OperadoresFiltros.En, New TConjunto(CStr(Param.Id)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' Rows whose name equals the empty string are left out, and the name match then
                ' runs on the name concatenated with the card id.
                Query.Where(New TField("A", "CF_Tarjeta_Nombre"), OperadoresFiltros.No_En, New TValue(""))
                Query.Where(New TField("A", "CF_Tarjeta_Nombre + A.CF_Tarjeta_Id"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Cliente Then
                Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(CStr(Param.Cliente)))
            End If
            ' Sorts by the ID1 alias defined above, so that column must stay in the select list.
            Query.OrdenBy("", "ID1")

            If Query.Open Then
                ' An empty result is still a success; only _Eof reports that there are no rows.
                _Eof = (Query.RowCount() <= 0)
                Clear()

                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message

            Return False
        End Try
    End Function
    ''' <summary>
    ''' A smaller variant of List: it has no point columns and no ID1 ordering. Nombre matches on
    ''' the name alone, and there is no client filter. Any other TipoFiltro lists every card of the
    ''' company. Errors are logged under the "List" label.
    ''' </summary>
    Public Function ListTarjeta(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Case1 As New TCase(New TField("A", "CF_Tarjeta_Estado"), New TValue("ACTIVA"), "Estado")
            Case1.AddWhen(New TValue("EN"), New TValue("ENTREGADA"))
            Case1.AddWhen(New TValue("CA"), New TValue("CAPTURADA"))
            Case1.AddWhen(New TValue("IN"), New TValue("INACTIVA"))


            Query.Selected(New TField("A", "CF_Tarjeta_Id", "Id"))
            Query.Selected(New TField("A", "CF_Id", "[CF]"))
            Query.Selected(Case1)
            Query.Selected(New TField("A", "CF_Tarjeta_Cedula", "Identificación"))
            Query.Selected(New TField("A", "CF_Tarjeta_Nombre", "Nombre"))
            Query.Selected(New TField("A", "CF_Tarjeta_Celular", "Célular"))
            Query.Selected(New TField("A", "CF_Tarjeta_Telefono", "Teléfono"))

            Query.From(New TFrom("Cliente_Frecuente_Tarjeta", "A", True))
            Query.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "CF_Tarjeta_Id"), OperadoresFiltros.En, New TConjunto(CStr(Param.Id)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "CF_Tarjeta_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            If Query.Open Then
                _Eof = (Query.RowCount() <= 0)
                Clear()

                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same keyed join and the same success and not-found handling as ListKey, including
    ''' the "ListKey" log label. It is the load step that ListKeyTarjetaDatos relies on.
    ''' </summary>
    Public Function ListKeyTarjeta() As Boolean

        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "CF_Id"))
            Query.Selected(New TField("B", "CF_Nombre"))
            Query.Selected(New TField("A", "CF_Tarjeta_Id"))
            Query.Selected(New TField("A", "Cliente_Id"))
            Query.Selected(New TField("A", "CF_Tarjeta_Estado"))

            Query.Selected(New TField("A", "CF_Tarjeta_Nombre"))
            Query.Selected(New TField("A", "CF_Tarjeta_Cedula"))
            Query.Selected(New TField("A", "CF_Tarjeta_Apdo"))
            Query.Selected(New TField("A", "CF_Tarjeta_Direccion"))
            Query.Selected(New TField("A", "CF_Tarjeta_Email"))
            Query.Selected(New TField("A", "CF_Tarjeta_Celular"))
            Query.Selected(New TField("A", "CF_Tarjeta_Fax"))
            Query.Selected(New TField("A", "CF_Tarjeta_Telefono"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Gl_Canjeado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Gl_Ganado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Lc_Canjeado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Punto_Lc_Ganado"))
            Query.Selected(New TField("A", "CF_Tarjeta_Fec_Actualizacion"))

            Query.Selected(New TField("B", "CF_Monto_Minimo"))
            Query.Selected(New TField("B", "CF_Punto_Costo"))
            Query.Selected(New TField("B", "CF_Punto_Minimo"))
            Query.Selected(New TField("B", "CF_Punto_Valor"))

            Query.From(New TFrom("Cliente_Frecuente_Tarjeta", "A", True))
            Query.From(New TFrom("Cliente_Frecuente", "B", True))
            Query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "CF_Tarjeta_Id"), , New TValue(_Cols.CF_Tarjeta_Id))
            Query.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "CF_Id"), , New TField("A", "CF_Id"))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()

                    _Data.Tables.Add(Query.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The result reflects only the card load. When pCargar_Art_Puntos is True, a failure to load
    ''' articles does not change the True result.
    ''' </summary>
    Public Function ListKeyTarjetaDatos(pCargar_Art_Puntos As Boolean) As Boolean

        If ListKeyTarjeta() = True Then
            If pCargar_Art_Puntos = True Then
                Cargar_Art_Puntos()
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Passes the loaded _Cols to TClienteFrecuenteCanje.Determina_Articulos. Only on success is
    ''' its Data stored in _Cols.Detalle; otherwise Detalle keeps whatever Record_Load's Initialize
    ''' left.
    ''' </summary>
    Private Sub Cargar_Art_Puntos()

        Dim _TCFClienteFrecuenteCanje As New TClienteFrecuenteCanje(_Transaccion.Conexion)
        If _TCFClienteFrecuenteCanje.Determina_Articulos(_Cols) = True Then
            _Cols.Detalle = _TCFClienteFrecuenteCanje.Data
        End If
    End Sub

    ''' <summary>
    ''' Copies only the first row of _Data.Tables(0) into _Cols. The column names match the select
    ''' lists of ListKey and ListKeyTarjeta, so this only works after one of them. List's aliased
    ''' columns such as "Id" would not supply "Emp_Id". The Initialize call clears fields from any
    ''' previous card first.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.CF_Id = .Item("CF_Id")
            _Cols.CF_Nombre = .Item("CF_Nombre")
            _Cols.CF_Tarjeta_Id = .Item("CF_Tarjeta_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            _Cols.Tarjeta_Estado = .Item("CF_Tarjeta_Estado")

            _Cols.Tarjeta_Nombre = .Item("CF_Tarjeta_Nombre")
            _Cols.Tarjeta_Cedula = .Item("CF_Tarjeta_Cedula")
            _Cols.Tarjeta_Apdo = .Item("CF_Tarjeta_Apdo")
            _Cols.Tarjeta_Direccion = .Item("CF_Tarjeta_Direccion")
            _Cols.Tarjeta_Email = .Item("CF_Tarjeta_Email")
            _Cols.Tarjeta_Celular = .Item("CF_Tarjeta_Celular")
            _Cols.Tarjeta_Fax = .Item("CF_Tarjeta_Fax")
            _Cols.Tarjeta_Telefono = .Item("CF_Tarjeta_Telefono")
            _Cols.Tarjeta_Punto_Gl_Canjeado = .Item("CF_Tarjeta_Punto_Gl_Canjeado")
            _Cols.Tarjeta_Punto_Gl_Ganado = .Item("CF_Tarjeta_Punto_Gl_Ganado")
            _Cols.Tarjeta_Punto_Lc_Canjeado = .Item("CF_Tarjeta_Punto_Lc_Canjeado")
            _Cols.Tarjeta_Punto_Lc_Ganado = .Item("CF_Tarjeta_Punto_Lc_Ganado")
            _Cols.CF_Monto_Minimo = .Item("CF_Monto_Minimo")
            _Cols.CF_Punto_Costo = .Item("CF_Punto_Costo")
            _Cols.CF_Punto_Minimo = .Item("CF_Punto_Minimo")
            _Cols.CF_Punto_Valor = .Item("CF_Punto_Valor")
            _Cols.Tarjeta_Fec_Actualizacion = .Item("CF_Tarjeta_Fec_Actualizacion")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1 'Esta tabla no lleva identidad
    End Function

    ''' <summary>
    ''' Returns True when another card in the same company and plan is already linked to
    ''' _Cols.Cliente_Id. A Cliente_Id of 0 means no client, so no conflict is possible and no query
    ''' is run. The card being edited is excluded by its own id, so saving the same client on the
    ''' same card again does not count. Only the first conflicting row's id goes into the message.
    ''' </summary>
    Private Function Cliente_Tiene_Tarjeta() As Boolean
        Try
            Dim Query As TQuery

            If _Cols.Cliente_Id = 0 Then
                Return False
            End If

            Query = New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("CF_Tarjeta_Id"))
                .From(New TFrom("Cliente_Frecuente_Tarjeta", True))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("CF_Id"), , New TValue(_Cols.CF_Id))
                .Where(New TField("CF_Tarjeta_Id"), OperadoresFiltros.No_En, New TValue(_Cols.CF_Tarjeta_Id))
                .Where(New TField("Cliente_Id"), , New TValue(_Cols.Cliente_Id))

                ' If the query fails to open, the function returns False without setting a
                ' message, so Modify proceeds as if there were no conflict.
                If .Open Then
                    If .RowCount > 0 Then
                        _MsgError = "El cliente ya está ligado a la tarjeta #" & .Data.Rows(0).Item("CF_Tarjeta_Id") & " dentro del plan."
                        Return True
                    End If
                End If
            End With

            Return False

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
