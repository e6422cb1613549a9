Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Namespace WELVAVEX.Seguridad
Public Class TSegBitacoraValidacionOpcion

    Inherits TManagerTable
    ''' <summary>
    ''' Col holds both the input for Insert, Modify, Remove and the key lookups and the row loaded
    ''' by ListKey. Set it fully before each call.
    ''' </summary>
    Private _Cols As TRegSegBitacoraValidacionOpcion = New TRegSegBitacoraValidacionOpcion()

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegSegBitacoraValidacionOpcion
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegBitacoraValidacionOpcion)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim lQuery As TInsert = New TInsert(_Transaccion.Conexion)
            lQuery.Table = "Seg_Bitacora_Validacion_Opcion"
            lQuery.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
            lQuery.Into("Menu_Id", New TValue(_Cols.Menu_Id))
            lQuery.Into("Opcion_Id", New TValue(_Cols.Opcion_Id))
            lQuery.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' The stored timestamp comes from the clock here and is copied into
            ' Col.Fecha_Validacion, so Modify, Remove and ListKey can find this row again
            ' through Col.
            _Cols.Fecha_Validacion = Now
            lQuery.Into("Bitacora_Fecha_Validacion", New TValue(_Cols.Fecha_Validacion))
            lQuery.Into("Bitacora_Descripcion", New TValue(_Cols.Descripcion))
            lQuery.Into("Bitacora_Comentario", New TValue(_Cols.Comentario))
            lQuery.Into("Bitacora_Tipo_Documento", New TValue(_Cols.Tipo_Documento))
            lQuery.Into("Bitacora_Documento", New TValue(_Cols.Documento))
            lQuery.Into("Bitacora_Pantalla", New TValue(_Cols.Pantalla))
            lQuery.Into("Emp_id", New TValue(_Cols.Emp_id))
            lQuery.Into("Suc_id", New TValue(_Cols.Suc_id))
            lQuery.Into("Caja_id", New TValue(_Cols.Caja_id))
            lQuery.Into("Cierre_id", New TValue(_Cols.Cierre_id))
            If lQuery.Execute Then
                Return True
            Else
                ' Failures never raise. The message goes to Save_Msg with the operation name, here
                ' "Insert", and into _MsgError, and the method returns False.
                Save_Msg(Me, lQuery.MSG_Error, "Insert")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch lEx As Exception
            Save_Msg(Me, lEx.Message, "Insert")
            _MsgError = lEx.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim lQuery As TUpdate = New TUpdate(_Transaccion.Conexion)
            lQuery.Table = "Seg_Bitacora_Validacion_Opcion"
            ' Only the descriptive columns and company, branch and cash register are rewritten.
            ' The five match columns and Cierre_id keep their stored values.
            lQuery.SetValue("Bitacora_Descripcion", New TValue(_Cols.Descripcion))
            lQuery.SetValue("Bitacora_Comentario", New TValue(_Cols.Comentario))
            lQuery.SetValue("Bitacora_Tipo_Documento", New TValue(_Cols.Tipo_Documento))
            lQuery.SetValue("Bitacora_Documento", New TValue(_Cols.Documento))
            lQuery.SetValue("Bitacora_Pantalla", New TValue(_Cols.Pantalla))
            lQuery.SetValue("Emp_id", New TValue(_Cols.Emp_id))
            lQuery.SetValue("Suc_id", New TValue(_Cols.Suc_id))
            lQuery.SetValue("Caja_id", New TValue(_Cols.Caja_id))
            lQuery.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            lQuery.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            lQuery.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            lQuery.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            ' A row is matched on module, menu, option, user and the exact validation timestamp.
            ' If none matches, the update changes nothing, and the result depends only on whether
            ' Execute succeeds.
            lQuery.Where(New TField("Bitacora_Fecha_Validacion"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha_Validacion))
            If lQuery.Execute Then
                Return True
            Else
                ' This is logged under "Update" although the method is Modify.
                Save_Msg(Me, lQuery.MSG_Error, "Update")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch lEx As Exception
            Save_Msg(Me, lEx.Message, "Update")
            _MsgError = lEx.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim lQuery As TDelete = New TDelete(_Transaccion.Conexion)
            lQuery.Table = "Seg_Bitacora_Validacion_Opcion"
            lQuery.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            lQuery.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            lQuery.Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            lQuery.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            ' This uses the same five-column match as Modify. Every row with that module, menu,
            ' option, user and timestamp is deleted.
            lQuery.Where(New TField("Bitacora_Fecha_Validacion"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha_Validacion))
            If lQuery.Execute Then
                Return True
            Else
                Save_Msg(Me, lQuery.MSG_Error, "Remove")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch lEx As Exception
            Save_Msg(Me, lEx.Message, "Remove")
            _MsgError = lEx.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim lQuery As TQuery = New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Consecutivo"))
            lQuery.Selected(New TField("A", "Modulo_Id"))
            lQuery.Selected(New TField("A", "Menu_Id"))
            lQuery.Selected(New TField("A", "Opcion_Id"))
            lQuery.Selected(New TField("A", "Usuario_Id"))
            lQuery.Selected(New TField("A", "Bitacora_Fecha_Validacion"))
            lQuery.Selected(New TField("A", "Bitacora_Descripcion"))
            lQuery.Selected(New TField("A", "Bitacora_Comentario"))
            lQuery.Selected(New TField("A", "Bitacora_Tipo_Documento"))
            lQuery.Selected(New TField("A", "Bitacora_Documento"))
            lQuery.Selected(New TField("A", "Bitacora_Pantalla"))
            lQuery.Selected(New TField("A", "Emp_id"))
            lQuery.Selected(New TField("A", "Suc_id"))
            lQuery.Selected(New TField("A", "Caja_id"))
            lQuery.Selected(New TField("A", "Cierre_id"))
            lQuery.From(New TFrom("Seg_Bitacora_Validacion_Opcion", "A", True))
            lQuery.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            lQuery.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            lQuery.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Opcion_Id))
            lQuery.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            lQuery.Where(New TField("A", "Bitacora_Fecha_Validacion"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha_Validacion))
            ' A failed Open leaves Col untouched. An empty result instead resets Col and sets
            ' _Eof, so callers must check the return value before reading Col.
            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0).Rows(0), so when several rows match, only the
                    ' first one returned is loaded into Col.
                    _Data.Tables.Add(lQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, lQuery.MSG_Error, "ListKey")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch lEx As Exception
            Save_Msg(Me, lEx.Message, "ListKey")
            _MsgError = lEx.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim lQuery As TQuery = New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Consecutivo"))
            lQuery.Selected(New TField("A", "Modulo_Id"))
            lQuery.Selected(New TField("A", "Menu_Id"))
            lQuery.Selected(New TField("A", "Opcion_Id"))
            lQuery.Selected(New TField("A", "Usuario_Id"))
            lQuery.Selected(New TField("A", "Bitacora_Fecha_Validacion"))
            lQuery.Selected(New TField("A", "Bitacora_Descripcion"))
            lQuery.Selected(New TField("A", "Bitacora_Comentario"))
            lQuery.Selected(New TField("A", "Bitacora_Tipo_Documento"))
            lQuery.Selected(New TField("A", "Bitacora_Documento"))
            lQuery.Selected(New TField("A", "Bitacora_Pantalla"))
            lQuery.Selected(New TField("A", "Emp_id"))
            lQuery.Selected(New TField("A", "Suc_id"))
            lQuery.Selected(New TField("A", "Caja_id"))
            lQuery.From(New TFrom("Seg_Bitacora_Validacion_Opcion", "A", True))
            ' The entries of one option and user from Param, validated from FechaDesde to
            ' FechaHasta, both bounds inclusive.
            lQuery.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Modulo))
            lQuery.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(Param.Menu))
            lQuery.Where(New TField("A", "Opcion_Id"), OperadoresFiltros.Igual, New TValue(Param.Opcion_id))
            lQuery.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))
            lQuery.Where(New TField("A", "Bitacora_Fecha_Validacion"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            lQuery.Where(New TField("A", "Bitacora_Fecha_Validacion"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))

            If lQuery.Open Then
                ' An empty result still returns True. _Eof is the only signal that nothing
                ' matched.
                _Eof = lQuery.RowCount <= 0
                Clear()
                _Data.Tables.Add(lQuery.Data)
                _MsgError = ""
                ' Col is reset after loading, so the rows are only in _Data and Col does not hold
                ' any of them. Cierre_id is not among the selected columns.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, lQuery.MSG_Error, "List")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch lEx As Exception
            Save_Msg(Me, lEx.Message, "List")
            _MsgError = lEx.Message
            Return False
        End Try
    End Function
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            ' Each column goes through CInt, CStr, CDate or CLng, and these throw on a database
            ' NULL. The caller's Try block turns that into a False return with the message in
            ' _MsgError.
            _Cols.Modulo_Id = CInt(.Item("Modulo_Id"))
            _Cols.Menu_Id = CInt(.Item("Menu_Id"))
            _Cols.Opcion_Id = CInt(.Item("Opcion_Id"))
            _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
            _Cols.Fecha_Validacion = CDate(.Item("Bitacora_Fecha_Validacion"))
            _Cols.Descripcion = CStr(.Item("Bitacora_Descripcion"))
            _Cols.Comentario = CStr(.Item("Bitacora_Comentario"))
            _Cols.Tipo_Documento = CStr(.Item("Bitacora_Tipo_Documento"))
            ' The document number is read as Long while the other ids are read as Integer.
            _Cols.Documento = CLng(.Item("Bitacora_Documento"))
            _Cols.Pantalla = CStr(.Item("Bitacora_Pantalla"))
            _Cols.Emp_id = CInt(.Item("Emp_id"))
            _Cols.Suc_id = CInt(.Item("Suc_id"))
            _Cols.Caja_id = CInt(.Item("Caja_id"))
            _Cols.Cierre_id = CInt(.Item("Cierre_id"))
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' This always returns 1. Insert never reads it, and the Consecutivo column is only ever
        ' selected, never written here.
        Return 1
    End Function
End Class
End Namespace
