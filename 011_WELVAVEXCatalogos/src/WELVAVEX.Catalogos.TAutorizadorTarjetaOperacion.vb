' Reads and updates rows of the Autorizador_Tarjeta_Operacion table, where each row is identified
' by Emp_id, Autorizador_Id and Tarjeta_Operacion_id and carries an Orden position within its
' company and autorizador. The shared _Cols record is the working row: callers set its key fields,
' ListKey fills the rest through Record_Load, and Modify, ListKeyXOrden and the reordering methods
' read it. Subir_Nivel and Bajar_Nivel swap Orden with the adjacent row by calling ListKey, then
' ListKeyXOrden, then two updates, and they use _Eof from those lookups to decide whether to
' continue. Errors are not rethrown to callers; they are logged with Save_Msg, kept in _MsgError,
' and reported as False or Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoDatos.OperadoresFiltros
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Public Class TAutorizadorTarjetaOperacion
    Inherits TManagerTable
    ''' <summary>
    ''' Working row shared by all methods; the key fields must be set here before calling Modify,
    ''' ListKey, ListKeyXOrden, Subir_Nivel or Bajar_Nivel.
    ''' </summary>
    Dim _Cols As New TRegAutorizadorTarjetaOperacion

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col replaces the whole record object, so later operations use the instance the
    ''' caller supplied.
    ''' </summary>
    Public Property Col() As TRegAutorizadorTarjetaOperacion
        Get
            Col = _Cols
        End Get
        Set(ByVal Value As TRegAutorizadorTarjetaOperacion)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Inserting is not supported: this override does nothing and reports failure.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Updates the name and active flag of the row matching the three key fields in _Cols, and
    ''' stamps the update date with the local clock (Now). Orden and Ejecucion_Automatica are left
    ''' untouched.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim x As New TUpdate(_Transaccion.Conexion)
            x.Table = "Autorizador_Tarjeta_Operacion"
            x.SetValue("Tarjeta_Operacion_Nombre", New TValue(_Cols.Tarjeta_Operacion_Nombre))
            x.SetValue("Tarjeta_Operacion_Activo", New TValue(_Cols.Activo))
            x.SetValue("Tarjeta_Operacion_Fec_Actualizacion", New TValue(Now))
            x.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            x.Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            x.Where(New TField("Tarjeta_Operacion_id"), , New TValue(_Cols.TarjetaOperacion_id))

            If x.Execute Then
                Return True
            Else
                Save_Msg(Me, x.MSG_Error, "Modify")
                MyBase._MsgError = x.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removing is not supported: this override does nothing and reports failure.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Loads one row by its full key into _Cols. When no row matches, it sets _Eof, sets the
    ''' message and re-initializes _Cols, which also clears the key fields the caller had set.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim x As New TQuery(_Transaccion.Conexion)

            x.Selected(New TField("A", "Emp_id"))
            x.Selected(New TField("A", "Autorizador_Id"))
            x.Selected(New TField("A", "Tarjeta_Operacion_id"))
            x.Selected(New TField("A", "Tarjeta_Operacion_Nombre"))
            x.Selected(New TField("A", "Tarjeta_Operacion_Orden"))
            x.Selected(New TField("A", "Tarjeta_Operacion_Activo"))
            x.Selected(New TField("A", "Tarjeta_Operacion_Ejecucion_Automatica"))

            x.From(New TFrom("Autorizador_Tarjeta_Operacion", "A", True))
            x.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            x.Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            x.Where(New TField("Tarjeta_Operacion_id"), , New TValue(_Cols.TarjetaOperacion_id))

            If x.Open Then
                If x.RowCount > 0 Then
                    _Eof = False

                    ' Clear runs before the new table is added so that Record_Load's Tables(0) is
                    ' this query's result.
                    Clear()
                    _Data.Tables.Add(x.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, x.MSG_Error, "ListKey")
                _MsgError = x.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on company in every case and adds at most one more condition chosen by TipoFiltro.
    ''' Any other TipoFiltro value lists all rows of the company, ordered by name. Columns are
    ''' aliased to Id and Nombre, which differ from the names Record_Load reads, and the result is
    ''' left in _Data without loading _Cols.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim qList As New TQuery(_Transaccion.Conexion)

            With qList
                .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                .Selected(New TField("A", "Autorizador_Id", "Autorizador_Id"))
                .Selected(New TField("A", "Tarjeta_Operacion_id", "Id"))
                .Selected(New TField("A", "Tarjeta_Operacion_Nombre", "Nombre"))
                .Selected(New TField("A", "Tarjeta_Operacion_Orden"))
                .Selected(New TField("A", "Tarjeta_Operacion_Activo"))
                .Selected(New TField("A", "Tarjeta_Operacion_Ejecucion_Automatica"))

                .From(New TFrom("Autorizador_Tarjeta_Operacion", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))

                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Tarjeta_Operacion_id"), , New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    ' Name filtering uses the Parecido operator with a TConjunto argument instead
                    ' of plain equality.
                    .Where(New TField("A", "Tarjeta_Operacion_Nombre"), Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Autorizador Then
                    .Where(New TField("A", "Autorizador_Id"), , New TValue(Param.Autorizador))
                End If

                .OrdenBy(New TField("A", "Tarjeta_Operacion_Nombre"))

                If .Open() Then

                    ' An empty result still returns True, so callers must check Eof to tell "no
                    ' rows" from success.
                    _Eof = (.RowCount <= 0)

                    Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = String.Empty
                    _Cols.Initialize()
                    Return True
                Else
                    ' Throwing here sends a query failure through the same logging path as
                    ' unexpected exceptions.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of one company and autorizador as typed records ordered by Orden. Only Id,
    ''' Nombre, Orden and Activo are filled. No rows gives an empty list, while an error gives
    ''' Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegAutorizadorTarjetaOperacion)
        Try
            Dim qList As New TQuery(_Transaccion.Conexion)
            Dim qLista As New List(Of TRegAutorizadorTarjetaOperacion)
            Dim _ParametrosGeneral As New TParametrosGeneral(_Transaccion.Conexion)

            With qList
                .Selected(New TField("A", "Tarjeta_Operacion_id", "Id"))
                .Selected(New TField("A", "Tarjeta_Operacion_Nombre", "Nombre"))
                .Selected(New TField("A", "Tarjeta_Operacion_Orden", "Orden"))
                .Selected(New TField("A", "Tarjeta_Operacion_Activo", "Activo"))

                .From(New TFrom("Autorizador_Tarjeta_Operacion", "A", True))
                .Where(New TField("Emp_id"), , New TValue(Param.Empresa))
                .Where(New TField("Autorizador_Id"), , New TValue(Param.Autorizador))

                .OrdenBy(New TField("Tarjeta_Operacion_Orden"))

                If .Open() Then

                    qLista = (From DtRow In .Data.Rows
                              Select New TRegAutorizadorTarjetaOperacion() With {
                                  .TarjetaOperacion_id = DtRow("Id"),
                                  .Tarjeta_Operacion_Nombre = DtRow("Nombre"),
                                  .Orden = DtRow("Orden"),
                                  .Activo = DtRow("Activo")}).ToList

                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Return qLista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the row at position pOrden within the company and autorizador currently in _Cols. The
    ''' method always returns a record; on a miss or an error the record is just freshly
    ''' constructed, so callers must read _Eof on a miss. A miss also re-initializes _Cols. A hit
    ''' leaves _Cols alone and replaces only _Data.
    ''' </summary>
    Public Function ListKeyXOrden(pOrden As Integer) As TRegAutorizadorTarjetaOperacion
        Dim Autorizador_Tarjeta_Operacion As New TRegAutorizadorTarjetaOperacion

        Try
            Dim Sel As New TQuery(_Transaccion.Conexion)

            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Autorizador_Id"))
            Sel.Selected(New TField("A", "Tarjeta_Operacion_Id"))
            Sel.Selected(New TField("A", "Tarjeta_Operacion_Orden"))

            Sel.From(New TFrom("Autorizador_Tarjeta_Operacion", "A", True))
            Sel.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            Sel.Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            Sel.Where(New TField("Tarjeta_Operacion_Orden"), , New TValue(pOrden))

            If Sel.Open Then
                If Sel.RowCount > 0 Then
                    _Eof = False

                    Clear()
                    _Data.Tables.Add(Sel.Data)

                    ' Only the first row is read, so if several rows share this Orden the others
                    ' are ignored.
                    With _Data.Tables(0).Rows(0)
                        Autorizador_Tarjeta_Operacion.Emp_id = .Item("Emp_Id")
                        Autorizador_Tarjeta_Operacion.Autorizador_Id = .Item("Autorizador_Id")
                        Autorizador_Tarjeta_Operacion.TarjetaOperacion_id = .Item("Tarjeta_Operacion_Id")
                        Autorizador_Tarjeta_Operacion.Orden = .Item("Tarjeta_Operacion_Orden")
                    End With

                    Return Autorizador_Tarjeta_Operacion
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()
                    Return Autorizador_Tarjeta_Operacion
                End If
            Else
                Save_Msg(Me, Sel.MSG_Error, "ListKeyXOrden")
                _MsgError = Sel.MSG_Error
                Return Autorizador_Tarjeta_Operacion
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return Autorizador_Tarjeta_Operacion
        End Try
    End Function

    ''' <summary>
    ''' Moves the current row up one position by swapping Orden with its predecessor. Example: the
    ''' row has Orden 3, ListKeyXOrden(2) finds row B, this row is set to 2, and Modificar_Orden
    ''' sets B to 3. If no row has Orden 2, it returns False before any update. If the second update
    ''' fails, the first has already run.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Try
            ' Reloads _Cols from the database so OrdenActual is the stored position, not whatever
            ' the caller left in Col.
            If Not ListKey() Then Return False
            Dim OrdenActual As Integer = Me._Cols.Orden
            Dim OrdenNuevo As Integer = OrdenActual - 1

            Dim autorizadorOut As TRegAutorizadorTarjetaOperacion = Me.ListKeyXOrden(OrdenNuevo)
            ' _Eof comes from ListKeyXOrden; on a miss _Cols has been reset, so stopping here
            ' keeps the updates from running with empty keys.
            If _Eof Then Return False

            Dim x As New TUpdate(_Transaccion.Conexion)
            x.Table = "Autorizador_Tarjeta_Operacion"
            x.SetValue("Tarjeta_Operacion_Orden", New TValue(OrdenNuevo))
            ' Getdate() is passed as a TField rather than a TValue, so it goes in as a server
            ' expression instead of a literal, unlike Modify, which sends Now.
            x.SetValue("Tarjeta_Operacion_Fec_Actualizacion", New TField("Getdate()"))
            x.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            x.Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            x.Where(New TField("Tarjeta_Operacion_id"), , New TValue(_Cols.TarjetaOperacion_id))

            If Not x.Execute Then Throw New Exception(x.MSG_Error)

            ' The neighbour takes the old position of this row, which completes the swap.
            If Not Me.Modificar_Orden(OrdenActual, autorizadorOut) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Subir_Nivel")
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of Subir_Nivel with Orden + 1. Example: Orden 3 swaps with the row at 4. For the row
    ''' with the highest Orden no successor exists, so it returns False without changes.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Try
            If Not ListKey() Then Return False
            Dim OrdenActual As Integer = Me._Cols.Orden
            Dim OrdenNuevo As Integer = OrdenActual + 1

            Dim autorizadorOut As TRegAutorizadorTarjetaOperacion = Me.ListKeyXOrden(OrdenNuevo)
            If _Eof Then Return False

            Dim x As New TUpdate(_Transaccion.Conexion)
            x.Table = "Autorizador_Tarjeta_Operacion"
            x.SetValue("Tarjeta_Operacion_Orden", New TValue(OrdenNuevo))
            x.SetValue("Tarjeta_Operacion_Fec_Actualizacion", New TField("Getdate()"))
            x.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            x.Where(New TField("Autorizador_Id"), , New TValue(_Cols.Autorizador_Id))
            x.Where(New TField("Tarjeta_Operacion_id"), , New TValue(_Cols.TarjetaOperacion_id))

            If Not x.Execute Then Throw New Exception(x.MSG_Error)

            If Not Me.Modificar_Orden(OrdenActual, autorizadorOut) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Bajar_Nivel")
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of Tables(0) into a re-initialized _Cols. Only a DBNull name is turned
    ''' into an empty string; the other columns are assigned as read.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.TarjetaOperacion_id = .Item("Tarjeta_Operacion_id")
            _Cols.Tarjeta_Operacion_Nombre = IIf(Not IsDBNull(.Item("Tarjeta_Operacion_Nombre")), .Item("Tarjeta_Operacion_Nombre"), "")
            _Cols.Orden = .Item("Tarjeta_Operacion_Orden")
            _Cols.Activo = .Item("Tarjeta_Operacion_Activo")
            _Cols.Ejecucion_Automatica = .Item("Tarjeta_Operacion_Ejecucion_Automatica")
        End With
    End Sub

    ''' <summary>
    ''' Always reports 1 as the next identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Sets the neighbour row found by ListKeyXOrden to pOrdenActual. Emp_id comes from _Cols,
    ''' while the autorizador and id come from the passed record. The error text is kept in
    ''' _MsgError so the reordering methods can rethrow it.
    ''' </summary>
    Private Function Modificar_Orden(pOrdenActual As Integer, pAutorizadorTarjetaOperacion As TRegAutorizadorTarjetaOperacion) As Boolean
        Try
            Dim xU As New TUpdate(_Transaccion.Conexion)
            xU.Table = "Autorizador_Tarjeta_Operacion"
            xU.SetValue("Tarjeta_Operacion_Orden", New TValue(pOrdenActual))
            xU.SetValue("Tarjeta_Operacion_Fec_Actualizacion", New TField("Getdate()"))
            xU.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            xU.Where(New TField("Autorizador_Id"), , New TValue(pAutorizadorTarjetaOperacion.Autorizador_Id))
            xU.Where(New TField("Tarjeta_Operacion_id"), , New TValue(pAutorizadorTarjetaOperacion.TarjetaOperacion_id))

            If Not xU.Execute Then
                Throw New Exception(xU.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Orden")
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
