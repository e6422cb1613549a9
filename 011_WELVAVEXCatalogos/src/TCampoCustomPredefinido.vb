' Maintains the predefined values of custom fields, stored in the table Campo_Custom_Predefinido
' and keyed by Tabla_Id, Campo_Id and Predefinido_Id. Callers fill Col, then call Insert, Modify,
' Remove or ListKey; List takes a ParamFilter and ListaPorTabla lists every value of the
' multiple-type fields of one table. Query results are placed in the inherited _Data, and ListKey
' also copies its first row back into Col through Record_Load. Failures are logged with Save_Msg
' and kept in _MsgError, and the method returns False instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Public Class TCampoCustomPredefinido : Inherits TManagerTable

    Private _Cols As New TRegCampoCustomPredefinido
    ''' <summary>
    ''' Campo_Tipo value that ListaPorTabla uses to choose which custom fields of the table are
    ''' listed.
    ''' </summary>
    Const _Tipo_Multiple As Integer = 4

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegCampoCustomPredefinido
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCampoCustomPredefinido)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim sql As New TInsert(_Transaccion.Conexion)
            sql.Table = "Campo_Custom_Predefinido"
            ' The new id comes from GetNext_Identity before any value is bound, so Col carries it
            ' after a successful insert. For example, if ids 1, 2 and 5 exist for this Tabla_Id
            ' and Campo_Id, the new row gets 6; gaps are not reused.
            _Cols.Predefinido_Id = GetNext_Identity()

            sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            sql.Into("Tabla_Id", New TValue(_Cols.Tabla_Id))
            sql.Into("Campo_Id", New TValue(_Cols.Campo_Id))
            sql.Into("Predefinido_Id", New TValue(_Cols.Predefinido_Id))
            sql.Into("Predefinido_Nombre", New TValue(_Cols.Nombre))
            ' The update date is always the current time and is not taken from Col.
            sql.Into("Predefinido_Fec_Actualizacion", New TValue(Now))

            If sql.Execute Then
                Return True
            End If
            WELVAVEX.MENSAJES.Save_Msg(Me, sql.MSG_Error, "Insert")
            _MsgError = sql.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim sql As New TUpdate(_Transaccion.Conexion)
            sql.Table = "Campo_Custom_Predefinido"
            ' Only the name and the update date change; the three ids in Col only choose the row.
            sql.SetValue("Predefinido_Nombre", New TValue(_Cols.Nombre))
            sql.SetValue("Predefinido_Fec_Actualizacion", New TValue(Now))


            sql.Where(New TField("Tabla_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tabla_Id))
            sql.Where(New TField("Campo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Campo_Id))
            sql.Where(New TField("Predefinido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Predefinido_Id))

            If sql.Execute Then
                Return True
            End If
            WELVAVEX.MENSAJES.Save_Msg(Me, sql.MSG_Error, "Modify")
            _MsgError = sql.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim sql As New TDelete(_Transaccion.Conexion)
            sql.Table = "Campo_Custom_Predefinido"

            ' Rows are matched on the same three ids that Modify and ListKey use.
            sql.Where(New TField("Tabla_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tabla_Id))
            sql.Where(New TField("Campo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Campo_Id))
            sql.Where(New TField("Predefinido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Predefinido_Id))

            If sql.Execute Then
                Return True
            End If

            WELVAVEX.MENSAJES.Save_Msg(Me, sql.MSG_Error, "Remove")
            _MsgError = sql.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Tabla_Id"))
            sql.Selected(New TField("A", "Campo_Id"))
            sql.Selected(New TField("A", "Predefinido_Id"))
            sql.Selected(New TField("A", "Predefinido_Nombre"))
            sql.From(New TFrom("Campo_Custom_Predefinido", "A", True))

            sql.Where(New TField("A", "Tabla_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tabla_Id))
            sql.Where(New TField("A", "Campo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Campo_Id))
            sql.Where(New TField("A", "Predefinido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Predefinido_Id))

            ' A found row makes _Eof False, replaces the held data and loads the first row into
            ' Col. No rows gives _Eof True, the message "No hay datos" and a reinitialised Col, so
            ' the keys must be set again before another lookup.
            If sql.Open Then
                If sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Record_Load()
                    Return True
                End If

                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If

            WELVAVEX.MENSAJES.Save_Msg(Me, sql.MSG_Error, "ListKey")
            _MsgError = sql.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            Dim nombreTabla As String = "Vacio"

            ' Only when Param.Empresa is positive is the field's Campo_Nombre read to name the
            ' result set; otherwise the name stays "Vacio". If this query fails it is only logged
            ' and the list still runs. If it opens with no matching row, Rows(0) throws and the
            ' Catch makes List return False.
            If Param.Empresa > 0 Then
                sql.Selected(New TField("A", "Campo_Nombre", "Nombre"))
                sql.From(New TFrom("Campo_Custom", "A", True))

                sql.Where(New TField("A", "Tabla_Id"), OperadoresFiltros.Igual, New TValue(Param.TableCampoCustom))
                sql.Where(New TField("A", "Campo_Id"), OperadoresFiltros.Igual, New TValue(Param.CampoCustom))

                If sql.Open Then
                    nombreTabla = CStr(sql.Data.Rows(0).Item("Nombre"))
                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, sql.MSG_Error, "List")
                End If
            End If

            ' The same TQuery is reused for the value query, so it is cleared of the name lookup
            ' first.
            sql.Clear()

            sql.Selected(New TField("A", "Predefinido_Id", "Id"))
            sql.Selected(New TField("A", "Predefinido_Nombre", "Nombre"))
            sql.From(New TFrom("Campo_Custom_Predefinido", "A", True))

            sql.Where(New TField("A", "Tabla_Id"), OperadoresFiltros.Igual, New TValue(Param.TableCampoCustom))
            sql.Where(New TField("A", "Campo_Id"), OperadoresFiltros.Igual, New TValue(Param.CampoCustom))

            ' A TipoFiltro of Nombre adds a Parecido match on the name, Id adds an exact id match,
            ' and any other value lists every predefined value of the field.
            If Param.TipoFiltro = TParam.Nombre Then
                sql.Where(New TField("Predefinido_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                sql.Where(New TField("Predefinido_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            ' An empty result still counts as success here: _Eof becomes True, the method returns
            ' True and the empty table replaces _Data, unlike ListKey, which returns False.
            If sql.Open Then
                _Eof = sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sql.Data)
                ' The field name found above, or "Vacio", becomes the DataSetName so callers can
                ' label the list.
                _Data.DataSetName = nombreTabla
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If

            WELVAVEX.MENSAJES.Save_Msg(Me, sql.MSG_Error, "List")
            _MsgError = sql.MSG_Error
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists each predefined value together with its field for the table in Col.Tabla_Id. The two
    ''' tables are joined on Emp_Id, Tabla_Id and Campo_Id, and rows are ordered by field id, then
    ''' value id.
    ''' </summary>
    Public Function ListaPorTabla() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "Campo_Id"))
            sql.Selected(New TField("A", "Campo_Nombre"))
            sql.Selected(New TField("B", "Predefinido_Id"))
            sql.Selected(New TField("B", "Predefinido_Nombre"))

            ' _Data is cleared first, so this result replaces any tables already held.
            sql.From(New TFrom("Campo_Custom", "A", True))
            sql.From(New TFrom("Campo_Custom_Predefinido", "B", True))

            sql.Where(New TField("A", "Tabla_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tabla_Id))
            sql.Where(New TField("A", "Campo_Tipo"), OperadoresFiltros.Igual, New TValue(_Tipo_Multiple))
            sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            sql.Where(New TField("B", "Tabla_Id"), OperadoresFiltros.Igual, New TField("A", "Tabla_Id"))
            sql.Where(New TField("B", "Campo_Id"), OperadoresFiltros.Igual, New TField("A", "Campo_Id"))
            sql.OrdenBy("A", "Campo_Id", TipoOrden.Ascendente)
            sql.OrdenBy("B", "Predefinido_Id", TipoOrden.Ascendente)
            If sql.Open Then
                ' With no rows, _Data is left unchanged and _Eof is not set, so callers should
                ' rely on the False result and _MsgError.
                If sql.RowCount > 0 Then
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Return True
                End If
                _MsgError = "No hay campos custom"
                Return False
            End If
            WELVAVEX.MENSAJES.Save_Msg(Me, sql.MSG_Error, "ListaPorTabla")
            _MsgError = sql.MSG_Error
            Return False


        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Only the first row of the first table is read. A null Predefinido_Nombre becomes an
        ' empty string, while a null id would make CInt throw.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Tabla_Id = CInt(.Item("Tabla_Id"))
            _Cols.Campo_Id = CInt(.Item("Campo_Id"))
            _Cols.Predefinido_Id = CInt(.Item("Predefinido_Id"))
            _Cols.Nombre = CStr(IIf(Not IsDBNull(.Item("Predefinido_Nombre")), .Item("Predefinido_Nombre"), ""))
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim sql As New TQuery(_Transaccion.Conexion)

        ' The next id is the highest Predefinido_Id within the same Tabla_Id and Campo_Id plus
        ' one, so numbering restarts at 1 for each field.
        sql.Selected(New TMax(New TField("A", "Predefinido_Id"), "Maximo"))
        sql.From(New TFrom("Campo_Custom_Predefinido", "A", True))

        sql.Where(New TField("A", "Tabla_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tabla_Id))
        sql.Where(New TField("A", "Campo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Campo_Id))

        If sql.Open Then
            ' MAX over no rows returns a null, which means the field has no values yet.
            If IsDBNull(sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Maximo arrives as an Object, so adding 1 depends on late binding; a maximum of 7
                ' returns 8.
                Return sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A query that fails to open throws, so Insert logs it and returns False.
            Throw New Exception(sql.MSG_Error)
        End If
    End Function
End Class
