' Manages per-user grants of menu options, where each row of Seg_Menu_Opciones_x_Usuario links a
' module, menu, option and user. Rows are read and written through the command builders TInsert,
' TUpdate, TDelete and TQuery, all built on the connection handed to TManagerTable. The overridden
' Insert, Modify, Remove, ListKey and List take their keys from the shared _Cols record, so a
' caller sets Col first and then calls the operation; ListKey loads the first row found back into
' _Cols through Record_Load. The remaining public functions take their values as parameters
' instead. One toggles a single grant inside a transaction, two return joined DataTables of
' options for a user, one maps options to TRegSegMenuOpciones objects, and Actualizar_Menu_Usuario
' rewrites Seg_Menu_x_Usuario rows in a transaction. Failures come back as False, an empty table
' or Nothing, with the message sent to Save_Msg and in most cases also kept in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Seguridad
Public Class TSegMenuOpcionesXUsuario
    Inherits TManagerTable

    ''' <summary>
    ''' Current record and shared state between calls: Insert, Modify, Remove, ListKey and List read
    ''' their four ids from it, and ListKey and List also overwrite it.
    ''' </summary>
    Dim _Cols As New TRegSegMenuOpcionesXUsuario
    ''' <summary>
    ''' The connection goes to TManagerTable, and every command below is built on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#Region " Campos Seg_Menu_Opciones_X_Usuario "
    ''' <summary>
    ''' Assigning a new record changes the ids that the next Insert, Remove, ListKey or List will
    ''' use.
    ''' </summary>
    Public Property Col() As TRegSegMenuOpcionesXUsuario
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegSegMenuOpcionesXUsuario)
            _Cols = Value
        End Set
    End Property
#End Region
#Region " Insertar de Seg_Menu_Opciones_X_Usuario "
    ''' <summary>
    ''' Writes the four ids from _Cols as a new row. A failed Execute and a thrown exception both
    ''' end in False, with the message logged through Save_Msg and copied to _MsgError, so callers
    ''' check the return value rather than catch. Unlike Actualizar_Menu_Opciones_x_Usuario, it sets
    ''' no Opcion_Fec_Actualizacion value.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Comm As New TInsert(_Transaccion.Conexion)
            Comm.Table = "Seg_menu_Opciones_x_Usuario"
            Comm.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
            Comm.Into("Menu_Id", New TValue(_Cols.Menu_Id))
            Comm.Into("Opcion_Id", New TValue(_Cols.Opcion_Id))
            Comm.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            If Comm.Execute Then
                Return True
            Else
                Save_Msg(Me, Comm.MSG_Error, "Insert")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region " Actualizar de Seg_menu_Opciones_x_Usuario "
    ''' <summary>
    ''' Builds its conditions from the four ids held in _Cols. Errors take the same Save_Msg and
    ''' _MsgError path as Insert, logged with "Modify" as the source.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim Comm As New TUpdate(_Transaccion.Conexion)
            Comm.Table = "Seg_menu_Opciones_x_Usuario"
            Comm.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Comm.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Comm.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            Comm.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Comm.Execute Then
                Return True
            Else
                Save_Msg(Me, Comm.MSG_Error, "Modify")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
#Region " Eliminar de Seg_menu_Opciones_x_Usuario "

    ''' <summary>
    ''' Filters the delete on the four ids held in _Cols. A False return carries the reason in
    ''' _MsgError.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Comm As New TDelete(_Transaccion.Conexion)
            Comm.Table = "Seg_menu_Opciones_x_Usuario"
            Comm.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Comm.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Comm.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            Comm.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Comm.Execute Then
                Return True
            Else
                Save_Msg(Me, Comm.MSG_Error, "Remove")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
#Region " Leer de Seg_menu_Opciones_x_Usuario "
    ''' <summary>
    ''' Looks up one grant by the four ids in _Cols. With at least one row it stores the result in
    ''' _Data and loads the first row back into _Cols. With zero rows it sets _Eof, stores "No hay
    ''' datos" in _MsgError, resets _Cols and returns False. So False means either not found or a
    ''' query error, and _MsgError tells the two apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Comm As New TQuery(_Transaccion.Conexion)

            Comm.Selected(New TField("A", "Modulo_Id"))
            Comm.Selected(New TField("A", "Menu_Id"))
            Comm.Selected(New TField("A", "Opcion_Id"))
            Comm.Selected(New TField("A", "Usuario_Id"))

            Comm.From(New TFrom("Seg_menu_Opciones_x_Usuario", "A", True))
            Comm.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Comm.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Comm.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            Comm.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Comm.Open Then
                If Comm.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new result is added. The RowCount check above
                    ' guarantees that Record_Load finds a Rows(0) to read.
                    Me.Clear()
                    _Data.Tables.Add(Comm.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Comm.MSG_Error, "ListKey")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same four-id filter as ListKey but treats an empty result as success. It returns
    ''' True whenever the query opens and sets _Eof when RowCount is 0 or less. It keeps the rows in
    ''' _Data for the caller to walk, clears _MsgError, and resets _Cols instead of loading a row
    ''' into it. Example: a filter matching nothing gives True with _Eof = True, where ListKey gives
    ''' False.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Comm As New TQuery(_Transaccion.Conexion)

            Comm.Selected(New TField("A", "Modulo_Id"))
            Comm.Selected(New TField("A", "Menu_Id"))
            Comm.Selected(New TField("A", "Opcion_Id"))
            Comm.Selected(New TField("A", "Usuario_Id"))

            Comm.From(New TFrom("Seg_menu_Opciones_x_Usuario", "A", True))
            Comm.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Comm.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Comm.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            Comm.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Comm.Open Then
                _Eof = (Comm.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Comm.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Comm.MSG_Error, "List")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Toggles one grant inside a transaction. When pWasChecked is False, a row with the four ids
    ''' and the current time in Opcion_Fec_Actualizacion is inserted. When it is True, the row
    ''' matching the four ids is deleted. A failed Execute is turned into an exception so that the
    ''' single Catch performs the RollBack. Otherwise Commit runs and True is returned.
    ''' </summary>
    Public Function Actualizar_Menu_Opciones_x_Usuario(ByVal pModuloId As Integer, ByVal pMenuID As Integer, ByVal pOpcionID As Integer, ByVal pUsuarioID As Integer, ByVal pWasChecked As Boolean) As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not pWasChecked Then
                Dim Comm As New TInsert(_Transaccion.Conexion)
                Comm.Table = "Seg_Menu_Opciones_x_Usuario"
                Comm.Into("Modulo_Id", New TValue(pModuloId))
                Comm.Into("Menu_Id", New TValue(pMenuID))
                Comm.Into("Opcion_Id", New TValue(pOpcionID))
                Comm.Into("Usuario_Id", New TValue(pUsuarioID))
                Comm.Into("Opcion_Fec_Actualizacion", New TValue(Now))
                If Not Comm.Execute Then
                    _MsgError = Comm.MSG_Error
                    Comm.Clear()
                    Throw New Exception(_MsgError)
                Else
                    Comm.Clear()
                End If
            Else
                Dim Comm As New TDelete(_Transaccion.Conexion)
                Comm.Table = "Seg_Menu_Opciones_x_Usuario"
                Comm.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                Comm.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuID))
                Comm.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcionID))
                Comm.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioID))
                If Not Comm.Execute Then
                    Comm.Clear()
                    Throw New Exception(_MsgError)
                Else
                    Comm.Clear()
                End If
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Undoes the begun transaction before logging; the caller only sees False.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the options of module pModulo_Id that user pUsuario_Id holds, together with the menu
    ''' name, option name and Opcion_Validar. Both joins are inner, so an option with no grant row
    ''' for that user, or no Seg_Menu row, is left out. Menu and option names are matched with the
    ''' Parecido operator through TConjunto rather than by equality.
    ''' </summary>
    Public Function ListKey_PickingWeb(ByVal pMenu_Nombre As String, ByVal pOpcion_Nombre As String, ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As System.Data.DataTable
        ' This empty DataTable is returned unchanged when the query fails to open, finds no rows
        ' or throws, so callers test Rows.Count rather than Nothing.
        Dim ldt_response As New DataTable
        Try
            Dim Joins As New TJoin(TTipoJoin.Inner, "Seg_Menu_Opciones_x_Usuario", "OU", True)
            Joins.Where(New TField("OU", "Modulo_Id"), OperadoresFiltros.Igual, New TField("MO", "Modulo_Id"))
            Joins.Where(New TField("OU", "Menu_Id"), OperadoresFiltros.Igual, New TField("MO", "Menu_Id"))
            Joins.Where(New TField("OU", "Opcion_Id"), OperadoresFiltros.Igual, New TField("MO", "Opcion_Id"))
            ' Putting the user id in the join condition restricts OU to that user's grants.
            Joins.Where(New TField("OU", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            Dim Join As New TJoin(TTipoJoin.Inner, "Seg_Menu", "M", True)
            Join.Where(New TField("M", "Modulo_Id"), OperadoresFiltros.Igual, New TField("MO", "Modulo_Id"))
            Join.Where(New TField("M", "Menu_Id"), OperadoresFiltros.Igual, New TField("MO", "Menu_Id"))
            Dim Comm As New TQuery(_Transaccion.Conexion)
            Comm.Selected(New TField("MO", "Modulo_Id"))
            Comm.Selected(New TField("MO", "Menu_Id"))
            Comm.Selected(New TField("MO", "Opcion_Id"))
            Comm.Selected(New TField("M", "Menu_Nombre"))
            Comm.Selected(New TField("MO", "Opcion_Nombre"))
            Comm.Selected(New TField("OU", "Usuario_Id"))
            Comm.Selected(New TField("MO", "Opcion_Validar"))
            Comm.From(New TFrom("Seg_Menu_Opciones", "MO", True))
            Comm.From(Joins)
            Comm.From(Join)
            Comm.Where(New TField("MO", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
            Comm.Where(New TField("MO", "Opcion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pOpcion_Nombre))
            Comm.Where(New TField("M", "Menu_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pMenu_Nombre))
            If Comm.Open Then
                If Comm.Data.Rows.Count > 0 Then
                    ldt_response = Comm.Data
                End If
            End If
            Return ldt_response
        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            Return ldt_response
        End Try
    End Function
    ''' <summary>
    ''' The menu options (TRegSegMenuOpciones) whose Opcion_Id is in pOpciones, a comma-separated list,
    ''' for the picking screens. Empty list when none match, Nothing on error.
    ''' </summary>
    Public Function Picking_Obtener_Opciones_Menu(ByVal pOpciones As String) As List(Of Object)
        Try
            Dim Comm As New TQuery(_Transaccion.Conexion)
            Comm.Selected(New TField("MO", "Modulo_Id"))
            Comm.Selected(New TField("MO", "Menu_Id"))
            Comm.Selected(New TField("MO", "Opcion_Id"))
            Comm.Selected(New TField("MO", "Opcion_Nombre"))
            Comm.Selected(New TField("MO", "Opcion_Url"))
            Comm.From(New TFrom("Seg_Menu_Opciones", "MO", True))
            ' The whole pOpciones string is passed to a single TConjunto and compared with the En
            ' operator, so one condition covers every listed id.
            Comm.Where(New TField("MO", "Opcion_Id"), OperadoresFiltros.En, New TConjunto(pOpciones))
            If Not Comm.Open Then
                Save_Msg(Me, Comm.MSG_Error, "Picking_Obtener_Opciones_Menu")
                Return Nothing
            End If
            Dim Lista As New List(Of Object)
            For Each Row As DataRow In Comm.Data.Rows
                ' Each row becomes one record, with Opcion_Nombre mapped to Nombre and Opcion_Url
                ' to Url, in the order the query returned them.
                Lista.Add(New TRegSegMenuOpciones With {.Modulo_Id = Row("Modulo_Id"), .Menu_Id = Row("Menu_Id"), .Opcion_Id = Row("Opcion_Id"), .Nombre = Row("Opcion_Nombre"), .Url = Row("Opcion_Url")})
            Next
            Return Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Picking_Obtener_Opciones_Menu")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every option of menu pMenuId with the user's grant beside it. The join to
    ''' Seg_Menu_Opciones_x_Usuario is a left join that carries the user id in its condition.
    ''' Options the user lacks therefore still appear, with a null OU.Usuario_Id. For example, an
    ''' option granted to user 7 shows 7 in that column, and an ungranted one shows null. The filter
    ''' is on Menu_Id only, not Modulo_Id.
    ''' </summary>
    Public Function Lista(ByVal pUsuarioID As Integer, ByVal pMenuId As Integer) As System.Data.DataTable
        ' Returned as is, empty, when the query fails, finds nothing or throws.
        Dim ldt_response As New DataTable
        Try
            Dim Joins As New TJoin(TTipoJoin.Left, "Seg_Menu_Opciones_x_Usuario", "OU", True)
            Joins.Where(New TField("OU", "Modulo_Id"), OperadoresFiltros.Igual, New TField("MO", "Modulo_Id"))
            Joins.Where(New TField("OU", "Menu_Id"), OperadoresFiltros.Igual, New TField("MO", "Menu_Id"))
            Joins.Where(New TField("OU", "Opcion_Id"), OperadoresFiltros.Igual, New TField("MO", "Opcion_Id"))
            Joins.Where(New TField("OU", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioID))
            Dim Comm As New TQuery(_Transaccion.Conexion)
            Comm.Selected(New TField("MO", "Modulo_Id"))
            Comm.Selected(New TField("MO", "Menu_Id"))
            Comm.Selected(New TField("MO", "Opcion_Id"))
            Comm.Selected(New TField("MO", "Opcion_Nombre"))
            Comm.Selected(New TField("OU", "Usuario_Id"))
            Comm.From(New TFrom("Seg_Menu_Opciones", "MO", True))
            Comm.From(Joins)
            Comm.Where(New TField("MO", "Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenuId))
            If Comm.Open Then
                If Comm.Data.Rows.Count > 0 Then
                    ldt_response = Comm.Data
                End If
            End If
            Return ldt_response
        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            Return ldt_response
        End Try
    End Function

    ''' <summary>
    ''' Rewrites Seg_Menu_x_Usuario from dt in one transaction. A first pass deletes existing rows
    ''' for each row's Modulo_Id, Rol_Id and Usuario_Id. A second pass then inserts one row per dt
    ''' row, including its Menu_Id. Because the deletes run first, menus absent from dt are dropped
    ''' for that module, role and user, and re-inserted menus are not added on top of the old rows.
    ''' An empty dt runs neither loop, commits and returns True.
    ''' </summary>
    Public Function Actualizar_Menu_Usuario(ByVal dt As DataTable) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim objDelete As New TDelete(_Transaccion.Conexion)
            objDelete.Table = "Seg_Menu_x_Usuario"
            For Each item As DataRow In dt.Rows
                ' The delete has no Menu_Id condition, so it removes every menu for that module,
                ' role and user. Rows of dt that share those three values repeat the same delete.
                objDelete.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(item.Item("Modulo_Id")))
                objDelete.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(item.Item("Rol_Id")))
                objDelete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(item.Item("Usuario_Id")))
                If Not objDelete.Execute Then
                    _MsgError = objDelete.MSG_Error
                    objDelete.Clear()
                    Throw New Exception(_MsgError)
                Else
                    ' Clear after each Execute lets the same objDelete be reused with the next
                    ' row's conditions.
                    objDelete.Clear()
                End If
            Next
            Dim objInsert As New TInsert(_Transaccion.Conexion)
            For Each rsMenu As DataRow In dt.Rows
                objInsert.Table = "Seg_Menu_x_Usuario"
                objInsert.Into("Modulo_Id", New TValue(rsMenu("Modulo_Id")))
                objInsert.Into("Menu_Id", New TValue(rsMenu("Menu_Id")))
                objInsert.Into("Rol_Id", New TValue(rsMenu("Rol_Id")))
                objInsert.Into("Usuario_Id", New TValue(rsMenu("Usuario_Id")))
                If Not objInsert.Execute Then
                    _MsgError = objInsert.MSG_Error
                    objInsert.Clear()
                    Throw New Exception(_MsgError)
                Else
                    ' Clear after each successful insert readies objInsert for the next row's
                    ' values.
                    objInsert.Clear()
                End If
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' RollBack undoes the deletes and any inserts already done, so a failure partway
            ' through leaves the table as it was before the call. The log entry uses "Remove" as
            ' its source whichever step failed.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Remove")
            Return False
        End Try
    End Function
#Region " Copiar Informacion del DataTable al record Registro "

    ''' <summary>
    ''' Resets _Cols and then copies the first row of the first table in _Data into it. It relies on
    ''' the caller having put a non-empty result in _Data, as ListKey does after its RowCount check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        'Inicializar Informacion del Objeto Columnas
        _Cols.Initialize()
        With (_Data.Tables(0).Rows(0))

            _Cols.Modulo_Id = .Item("Modulo_Id")
            _Cols.Menu_Id = .Item("Menu_Id")
            _Cols.Opcion_Id = .Item("Opcion_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")
        End With
    End Sub
#End Region
#Region " Otras Funciones "
    ''' <summary>
    ''' Returns the constant 1 without reading the table; rows here are identified by the four ids
    ''' the caller supplies.
    ''' </summary>
    Protected Overloads Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region

End Class
End Namespace
