' Maps one permission-request table to insert, update, delete and query operations built with the
' TInsert, TUpdate, TDelete and TQuery builders, all run on the connection of the inherited
' _Transaccion. Every method reads its values and filters from the shared _Cols record, so a
' caller fills Col before calling. ListKey and List put their result table into the inherited
' _Data and set _Eof, and Record_Load copies a loaded row back into _Cols. Lista instead returns
' typed records joined with module, menu, option and user names. Failures return False, or Nothing
' for Lista, with the text left in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Seguridad
Public Class TSegMenuOpcionesXUsuarioPermiso
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the record that every operation reads. ListKey overwrites it through Record_Load, and
    ''' List and an empty ListKey reset it with Initialize, so values set before those calls do not
    ''' survive them.
    ''' </summary>
    Dim _Cols As New TRegSegMenuOpcionesXUsuarioPermiso

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter replaces the reference, so the caller's object becomes the one later calls read
    ''' from and, through Record_Load, write into.
    ''' </summary>
    Property Col() As TRegSegMenuOpcionesXUsuarioPermiso
        Get
            Return _Cols
        End Get
        Set(pValor As TRegSegMenuOpcionesXUsuarioPermiso)
            _Cols = pValor
        End Set
    End Property

    ''' <summary>
    ''' Writes the twelve data columns from _Cols. Consecutivo is not among the inserted columns.
    ''' Returns True only when Execute succeeds; a builder failure or an exception is logged through
    ''' Save_Msg and copied into _MsgError before returning False.
    ''' </summary>
    Overrides Function Insert() As Boolean
        Try
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Seg_Menu_Opciones_x_Usuario_Permiso"

            Ins.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
            Ins.Into("Menu_Id", New TValue(_Cols.Menu_Id))
            Ins.Into("Opcion_Id", New TValue(_Cols.Opcion_Id))
            Ins.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Ins.Into("Opcion_Fec_Solicita", New TValue(_Cols.Opcion_Fec_Solicita))
            Ins.Into("Usuario_Autoriza", New TValue(_Cols.Usuario_Autoriza))
            Ins.Into("Opcion_Fec_Autoriza", New TValue(_Cols.Opcion_Fec_Autoriza))
            Ins.Into("Opcion_Estado", New TValue(_Cols.Opcion_Estado))
            Ins.Into("Opcion_Fec_Actualiza", New TValue(_Cols.Opcion_Fec_Actualiza))
            Ins.Into("Opcion_Documento_Llave", New TValue(_Cols.Opcion_Documento_Llave))
            Ins.Into("Opcion_Documento_Referencia", New TValue(_Cols.Opcion_Documento_Referencia))
            Ins.Into("Opcion_Documento_Validar", New TValue(_Cols.Opcion_Documento_Validar))

            If Ins.Execute Then
                Return True
            Else
                ' The builder's error text is logged with the method name as its source, while the
                ' catch block below logs with the exception's own Source.
                Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Changes only the authorizing user, the state and two dates of the row whose Consecutivo
    ''' equals _Cols.Consecutivo, so that field must be set first, for example from a record
    ''' returned by Lista. The other values in _Cols are ignored here.
    ''' </summary>
    Overrides Function Modify() As Boolean
        Try
            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "Seg_Menu_Opciones_x_Usuario_Permiso"
            update.SetValue("Usuario_Autoriza", New TValue(_Cols.Usuario_Autoriza))
            ' Both dates come from the clock at call time, not from _Cols. Each comes from its own
            ' call to Now(), so the two stored values can differ by a few ticks.
            update.SetValue("Opcion_Fec_Autoriza", New TValue(Now()))
            update.SetValue("Opcion_Estado", New TValue(_Cols.Opcion_Estado))
            update.SetValue("Opcion_Fec_Actualiza", New TValue(Now()))
            ' Consecutivo is the only filter, so this statement can touch at most the rows that
            ' share that value.
            update.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo))


            If update.Execute Then
                Return True
            Else
                Save_Msg(Me, update.MSG_Error, "Modify")
                _MsgError = update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one equality filter for each of the twelve data columns instead of using Consecutivo.
    ''' A row is matched only when every value in _Cols equals the stored value, dates included to
    ''' their stored precision. Loading the row with ListKey first is one way to fill _Cols with
    ''' exactly those values.
    ''' </summary>
    Overrides Function Remove() As Boolean
        Try
            Dim delete As New TDelete(_Transaccion.Conexion)
            delete.Table = "Seg_Menu_Opciones_x_Usuario_Permiso"
            delete.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            delete.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            delete.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            delete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            delete.Where(New TField("Opcion_Fec_Solicita"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Solicita))
            delete.Where(New TField("Usuario_Autoriza"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Autoriza))
            delete.Where(New TField("Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Autoriza))
            delete.Where(New TField("Opcion_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Estado))
            delete.Where(New TField("Opcion_Fec_Actualiza"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Actualiza))
            delete.Where(New TField("Opcion_Documento_Llave"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Llave))
            delete.Where(New TField("Opcion_Documento_Referencia"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Referencia))
            delete.Where(New TField("Opcion_Documento_Validar"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Validar))


            If delete.Execute Then
                Return True
            Else
                Save_Msg(Me, delete.MSG_Error, "Remove")
                _MsgError = delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up rows whose twelve columns equal the values in _Cols. When rows come back, the
    ''' result replaces the inherited data, Record_Load copies the first row into _Cols, and the
    ''' method returns True. With zero rows it sets _Eof, stores a fixed message, resets _Cols and
    ''' returns False without logging. That means False covers both "not found" and "query failed";
    ''' _Eof tells them apart.
    ''' </summary>
    Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Modulo_Id"))
            Sql.Selected(New TField("A", "Menu_Id"))
            Sql.Selected(New TField("A", "Opcion_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("A", "Opcion_Fec_Solicita"))
            Sql.Selected(New TField("A", "Usuario_Autoriza"))
            Sql.Selected(New TField("A", "Opcion_Fec_Autoriza"))
            Sql.Selected(New TField("A", "Opcion_Estado"))
            Sql.Selected(New TField("A", "Opcion_Fec_Actualiza"))
            Sql.Selected(New TField("A", "Opcion_Documento_Llave"))
            Sql.Selected(New TField("A", "Opcion_Documento_Referencia"))
            Sql.Selected(New TField("A", "Opcion_Documento_Validar"))


            Sql.From(New TFrom("Seg_Menu_Opciones_x_Usuario_Permiso", "A", True))
            Sql.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Sql.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Sql.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            Sql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            Sql.Where(New TField("A", "Opcion_Fec_Solicita"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Solicita))
            Sql.Where(New TField("A", "Usuario_Autoriza"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Autoriza))
            Sql.Where(New TField("A", "Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Autoriza))
            Sql.Where(New TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Estado))
            Sql.Where(New TField("A", "Opcion_Fec_Actualiza"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Actualiza))
            Sql.Where(New TField("A", "Opcion_Documento_Llave"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Llave))
            Sql.Where(New TField("A", "Opcion_Documento_Referencia"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Referencia))
            Sql.Where(New TField("A", "Opcion_Documento_Validar"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Validar))


            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added because Record_Load reads
                    ' Tables(0).
                    Clear()

                    _Data.Tables.Add(Sql.Data)
                    ' Runs only inside the RowCount > 0 branch, so Rows(0) exists when Record_Load
                    ' indexes it.
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = ("No hay datos")
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same twelve-column equality filter as ListKey, but leaves the rows in _Data for the
    ''' caller instead of loading one into _Cols. It returns True whenever the query opens, even
    ''' with no rows.
    ''' </summary>
    Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Modulo_Id"))
            Sql.Selected(New TField("A", "Menu_Id"))
            Sql.Selected(New TField("A", "Opcion_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("A", "Opcion_Fec_Solicita"))
            Sql.Selected(New TField("A", "Usuario_Autoriza"))
            Sql.Selected(New TField("A", "Opcion_Fec_Autoriza"))
            Sql.Selected(New TField("A", "Opcion_Estado"))
            Sql.Selected(New TField("A", "Opcion_Fec_Actualiza"))
            Sql.Selected(New TField("A", "Opcion_Documento_Llave"))
            Sql.Selected(New TField("A", "Opcion_Documento_Referencia"))
            Sql.Selected(New TField("A", "Opcion_Documento_Validar"))


            Sql.From(New TFrom("Seg_Menu_Opciones_x_Usuario_Permiso", "A", True))
            Sql.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Sql.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Sql.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            Sql.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            Sql.Where(New TField("A", "Opcion_Fec_Solicita"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Solicita))
            Sql.Where(New TField("A", "Usuario_Autoriza"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Autoriza))
            Sql.Where(New TField("A", "Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Autoriza))
            Sql.Where(New TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Estado))
            Sql.Where(New TField("A", "Opcion_Fec_Actualiza"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Fec_Actualiza))
            Sql.Where(New TField("A", "Opcion_Documento_Llave"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Llave))
            Sql.Where(New TField("A", "Opcion_Documento_Referencia"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Referencia))
            Sql.Where(New TField("A", "Opcion_Documento_Validar"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Documento_Validar))


            If Sql.Open Then
                ' For example, a query that returns 0 rows gives _Eof = True while the method
                ' still returns True, so callers check _Eof rather than the return value to detect
                ' an empty result.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' _Cols is reset after the search, so the filter values the caller supplied are
                ' gone once List returns.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns records with state "PE", numbered from highest Consecutivo to lowest, each with the
    ''' module, menu, option and user names looked up through left joins. It returns Nothing on any
    ''' failure, and an empty list when no row qualifies. Unlike the other methods, it does not use
    ''' _Data, _Eof or _Cols.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSegMenuOpcionesXUsuarioPermiso)
        Dim ColList As New List(Of TRegSegMenuOpcionesXUsuarioPermiso)
        Try

            ' Left joins keep a permission row even when its module, menu, option or user is not
            ' found. In that case the name column is null. B joins on module, C on module and
            ' menu, D on module, menu and option, and E on user.
            Dim TModulo As New TJoin(TTipoJoin.Left, "[Seg_Modulo]", "B", True)
            TModulo.Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
            Dim TMenu As New TJoin(TTipoJoin.Left, "[Seg_Menu]", "C", True)
            TMenu.Where(New TField("C", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
            TMenu.Where(New TField("C", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
            Dim Topcion As New TJoin(TTipoJoin.Left, "[Seg_Menu_Opciones]", "D", True)
            Topcion.Where(New TField("D", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
            Topcion.Where(New TField("D", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))
            Topcion.Where(New TField("D", "Opcion_Id"), OperadoresFiltros.Igual, New TField("A", "Opcion_Id"))
            Dim TUsuario As New TJoin(TTipoJoin.Left, "[Seg_Usuario]", "E", True)
            TUsuario.Where(New TField("E", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))

            Dim Sql As New TQuery(_Transaccion.Conexion)

            ' The names given in these selections are the ones the Row(...) lookups below rely on.
            ' Renaming one here without changing its lookup breaks the conversion for every row.
            Sql.Selected(New TField("A", "Consecutivo", "Consecutivo"))
            Sql.Selected(New TField("A", "Opcion_Estado", "Opcion_Estado"))
            Sql.Selected(New TField("A", "Modulo_Id", "Modulo_Id"))
            Sql.Selected(New TField("B", "Modulo_Nombre", "Modulo_Nombre"))
            Sql.Selected(New TField("A", "Opcion_Fec_Solicita", "Opcion_Fec_Solicita"))
            Sql.Selected(New TField("A", "Menu_Id", "Menu_Id"))
            Sql.Selected(New TField("C", "Menu_Nombre", "Menu_Nombre"))
            Sql.Selected(New TField("A", "Opcion_Id", "Opcion_Id"))
            Sql.Selected(New TField("D", "Opcion_Nombre", "Opcion_Nombre"))
            Sql.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            Sql.Selected(New TField("E", "Usuario_Nombre", "Usuario_Nombre"))
            Sql.Selected(New TField("A", "Opcion_Documento_Llave", "Opcion_Documento_Llave"))
            Sql.Selected(New TField("A", "Opcion_Documento_Referencia", "Opcion_Documento_Referencia"))

            Sql.From(New TFrom("Seg_menu_Opciones_x_Usuario_permiso", "A", True))
            Sql.From(TModulo)
            Sql.From(TMenu)
            Sql.From(Topcion)
            Sql.From(TUsuario)

            Sql.Where(New TField("A", "Consecutivo"), OperadoresFiltros.Igual, New TField("A", "Consecutivo"))
            ' Only rows in state "PE" are returned, whatever values _Cols holds.
            Sql.Where(New TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, New TValue("PE"))
            ' Highest Consecutivo first; for example, rows numbered 7, 12 and 9 come back as 12,
            ' 9, 7.
            Sql.OrdenBy(New TField("A", "Consecutivo"), TipoOrden.DesCendente)

            If Sql.Open Then
                For Each Row As DataRow In Sql.Data.Rows
                    Dim Reg As New TRegSegMenuOpcionesXUsuarioPermiso

                    ' Rows with a null Usuario_Id are skipped. Every other row goes through the
                    ' conversions below. A null name or document column becomes an empty string; a
                    ' null in any other column throws and the whole call returns Nothing.
                    If IsDBNull(Row("Usuario_Id")) Then
                    Else

                        ' These conversions need non-null values. A row that passes the Usuario_Id
                        ' check but has a null in one of these columns ends the call with Nothing,
                        ' as the comment above notes.
                        Reg.Consecutivo = CType(Row("Consecutivo"), Int32)
                        Reg.Opcion_Estado = CType(Row("Opcion_Estado"), String)
                        Reg.Modulo_Id = CType(Row("Modulo_Id"), Int32)
                        Reg.Modulo_Nombre = Row("Modulo_Nombre").ToString()
                        Reg.Opcion_Fec_Solicita = CType(Row("Opcion_Fec_Solicita"), Date)
                        Reg.Menu_Id = CType(Row("Menu_Id"), Int32)
                        Reg.Menu_Nombre = Row("Menu_Nombre").ToString()
                        Reg.Opcion_Id = CType(Row("Opcion_Id"), Int32)
                        Reg.Opcion_Nombre = Row("Opcion_Nombre").ToString()
                        Reg.Usuario_Id = CType(Row("Usuario_Id"), Int32)
                        Reg.Usuario_Nombre = Row("Usuario_Nombre").ToString()
                        Reg.Opcion_Documento_Llave = Row("Opcion_Documento_Llave").ToString()
                        Reg.Opcion_Documento_Referencia = Row("Opcion_Documento_Referencia").ToString()

                        ColList.Add(Reg)
                    End If
                Next
            Else
                ' Returns Nothing rather than an empty list, so a caller must check for Nothing
                ' before iterating.
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return Nothing
            End If


        Catch ex As Exception
            ' Unlike the other methods, this catch block does not call Save_Msg. The error is only
            ' available through _MsgError.
            _MsgError = ex.Message
            Return Nothing
        End Try

        ' Reached only when the query opened. The list can be empty if no rows matched or if every
        ' matching row had a null Usuario_Id.
        Return ColList

    End Function


    ''' <summary>
    ''' Copies the first row of the first loaded table into _Cols after resetting it. Consecutivo is
    ''' neither selected by ListKey nor copied here, so it keeps the value Initialize gives it.
    ''' There are no null checks, so a null in any of these columns raises a cast exception. Under
    ''' ListKey, that exception is caught and ListKey returns False after the result table has
    ''' already been added to _Data.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Modulo_Id = CType(.Item("Modulo_Id"), Int32)
            _Cols.Menu_Id = CType(.Item("Menu_Id"), Int32)
            _Cols.Opcion_Id = CType(.Item("Opcion_Id"), Int32)
            _Cols.Usuario_Id = CType(.Item("Usuario_Id"), Int32)
            _Cols.Opcion_Fec_Solicita = CType(.Item("Opcion_Fec_Solicita"), Date)
            _Cols.Usuario_Autoriza = CType(.Item("Usuario_Autoriza"), Int32)
            _Cols.Opcion_Fec_Autoriza = CType(.Item("Opcion_Fec_Autoriza"), Date)
            _Cols.Opcion_Estado = CType(.Item("Opcion_Estado"), String)
            _Cols.Opcion_Fec_Actualiza = CType(.Item("Opcion_Fec_Actualiza"), Date)
            _Cols.Opcion_Documento_Llave = CType(.Item("Opcion_Documento_Llave"), String)
            _Cols.Opcion_Documento_Referencia = CType(.Item("Opcion_Documento_Referencia"), String)
            _Cols.Opcion_Documento_Validar = CType(.Item("Opcion_Documento_Validar"), String)


        End With

    End Sub

    ''' <summary>
    ''' Returns the constant 1 and does not query the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
End Namespace
