' Reads and writes rows of the Video_x_Sucursal table, keyed by Emp_Id, Suc_Id and Video_Id. Each
' statement is built with TInsert, TUpdate, TDelete or TQuery on the connection of _Transaccion.
' Row values travel through _Cols: callers fill it before Insert, Modify or Remove, and ListKey
' fills it from the matched row through Record_Load. The query methods place their result table in
' _Data and set _Eof and _MsgError. ObtenerLocalizacionVideoAsociado first calls ObtenerNiveles to
' build the Empresa, Nivel1, Nivel2, Nivel3 and Sucursal tree for Param.Empresa, then marks each
' Sucursal row that holds the video in Param.Video.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL

Public Class TVideoXSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the values of one row. Insert, Modify, Remove and ListKey read their keys from
    ''' whatever instance is current, and the Col setter replaces that instance outright.
    ''' </summary>
    Private _Cols As TRegVideoXSucursal
    ''' <summary>
    ''' Used only by Remove, after a delete succeeds.
    ''' </summary>
    Private _Bitacora As TBitacoraSQL

    ''' <summary>
    ''' Creates _Cols and _Bitacora up front so that Col and Remove have objects to work with before
    ''' any caller assigns one.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegVideoXSucursal
        _Bitacora = New TBitacoraSQL
    End Sub

    Public Property Col As TRegVideoXSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegVideoXSucursal)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes all fourteen row columns from _Cols, plus Video_Fec_Actualizacion. On a failed
    ''' Execute or an exception it passes the error to Save_Msg, copies it into _MsgError and
    ''' returns False.
    ''' </summary>
    Public Overloads Overrides Function Insert() As Boolean
        Try
            Dim MyInsert As New TInsert(_Transaccion.Conexion)
            MyInsert.Table = "Video_x_Sucursal"
            MyInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            MyInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            MyInsert.Into("Video_Id", New TValue(_Cols.Video_Id))
            MyInsert.Into("Video_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            MyInsert.Into("Video_Fecha_Final", New TValue(_Cols.Fecha_Final))
            MyInsert.Into("Video_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            MyInsert.Into("Video_Hora_Final", New TValue(_Cols.Hora_Final))
            MyInsert.Into("Video_Dia1", New TValue(_Cols.Dia1))
            MyInsert.Into("Video_Dia2", New TValue(_Cols.Dia2))
            MyInsert.Into("Video_Dia3", New TValue(_Cols.Dia3))
            MyInsert.Into("Video_Dia4", New TValue(_Cols.Dia4))
            MyInsert.Into("Video_Dia5", New TValue(_Cols.Dia5))
            MyInsert.Into("Video_Dia6", New TValue(_Cols.Dia6))
            MyInsert.Into("Video_Dia7", New TValue(_Cols.Dia7))
            ' Now is the local clock of this process at the moment the insert is built, not a
            ' server-side timestamp.
            MyInsert.Into("Video_Fec_Actualizacion", New TValue(Now))
            If MyInsert.Execute Then
                Return True
            End If
            ' Reached only when Execute returned False. The literal "Insert" goes to Save_Msg with
            ' the builder's own error text.
            Save_Msg(Me, MyInsert.MSG_Error, "Insert")
            _MsgError = (MyInsert.MSG_Error)
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates the schedule and Dia columns of one existing row and re-stamps
    ''' Video_Fec_Actualizacion. The key columns appear only in the Where conditions, so changing
    ''' Emp_Id, Suc_Id or Video_Id in _Cols points the update at a different row rather than
    ''' re-keying the current one.
    ''' </summary>
    Public Overloads Overrides Function Modify() As Boolean
        Try

            Dim MyUpdate As New TUpdate(_Transaccion.Conexion)

            MyUpdate.Table = "Video_x_Sucursal"
            MyUpdate.SetValue("Video_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            MyUpdate.SetValue("Video_Fecha_Final", New TValue(_Cols.Fecha_Final))
            MyUpdate.SetValue("Video_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            MyUpdate.SetValue("Video_Hora_Final", New TValue(_Cols.Hora_Final))
            MyUpdate.SetValue("Video_Dia1", New TValue(_Cols.Dia1))
            MyUpdate.SetValue("Video_Dia2", New TValue(_Cols.Dia2))
            MyUpdate.SetValue("Video_Dia3", New TValue(_Cols.Dia3))
            MyUpdate.SetValue("Video_Dia4", New TValue(_Cols.Dia4))
            MyUpdate.SetValue("Video_Dia5", New TValue(_Cols.Dia5))
            MyUpdate.SetValue("Video_Dia6", New TValue(_Cols.Dia6))
            MyUpdate.SetValue("Video_Dia7", New TValue(_Cols.Dia7))
            MyUpdate.SetValue("Video_Fec_Actualizacion", New TValue(Now))
            ' The three key conditions together select the row to update. They mirror the
            ' conditions used by Remove and ListKey.
            MyUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            MyUpdate.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

            If MyUpdate.Execute Then
                Return True
            End If
            Save_Msg(Me, MyUpdate.MSG_Error, "Modify")
            _MsgError = (MyUpdate.MSG_Error)

            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row matching the three keys held in _Cols. Only a successful delete is passed to
    ''' _Bitacora.
    ''' </summary>
    Public Overloads Overrides Function Remove() As Boolean
        Try
            ' Me.GetType.Name is the runtime type name, so a derived class would record its own
            ' name here.
            _Bitacora.Concepto = Me.GetType.Name
            Dim MyDelete As New TDelete(_Transaccion.Conexion)

            MyDelete.Table = "Video_x_Sucursal"
            MyDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            MyDelete.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

            If MyDelete.Execute Then
                ' Passes the SQL text the delete builder produced, together with Emp_Id and Suc_Id
                ' from _Cols. If Add or Guardar throws, the catch returns False even though the
                ' delete has already executed.
                _Bitacora.Add("Video_x_Sucursal", MyDelete.SQL, _Cols.Emp_Id, _Cols.Suc_Id, 0, 0, "")
                _Bitacora.Guardar()
                Return True
            End If
            Save_Msg(Me, MyDelete.MSG_Error, "Remove")
            _MsgError = (MyDelete.MSG_Error)
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row matching the three keys in _Cols and copies it back into _Cols through
    ''' Record_Load.
    ''' </summary>
    Public Overloads Overrides Function ListKey() As Boolean

        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)

            MyQuery.Selected(New TField("A", "Emp_Id"))
            MyQuery.Selected(New TField("A", "Suc_Id"))
            MyQuery.Selected(New TField("A", "Video_Id"))
            MyQuery.Selected(New TField("A", "Video_Fecha_Inicio"))
            MyQuery.Selected(New TField("A", "Video_Fecha_Final"))
            MyQuery.Selected(New TField("A", "Video_Hora_Inicio"))
            MyQuery.Selected(New TField("A", "Video_Hora_Final"))
            MyQuery.Selected(New TField("A", "Video_Dia1"))
            MyQuery.Selected(New TField("A", "Video_Dia2"))
            MyQuery.Selected(New TField("A", "Video_Dia3"))
            MyQuery.Selected(New TField("A", "Video_Dia4"))
            MyQuery.Selected(New TField("A", "Video_Dia5"))
            MyQuery.Selected(New TField("A", "Video_Dia6"))
            MyQuery.Selected(New TField("A", "Video_Dia7"))

            MyQuery.From(New TFrom("Video_x_Sucursal", "A", True))
            MyQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            MyQuery.Where(New TField("Video_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Video_Id))

            ' There are three outcomes. If rows are found, the first row is loaded and the method
            ' returns True. If none are found, _Eof becomes True, _MsgError becomes "No hay datos"
            ' and the method returns False. If Open fails, _Eof is left as it was. Callers must
            ' check _Eof to tell "not found" apart from a query error, because both return False.
            If MyQuery.Open Then
                If MyQuery.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added. Record_Load reads Tables(0) and
                    ' expects it to be this result.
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
            End If
            Save_Msg(Me, MyQuery.MSG_Error)
            _MsgError = (MyQuery.MSG_Error)
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a display list of the videos assigned to one Emp_Id and Suc_Id. The list is joined
    ''' to table Video for the name, and dates and times come back as formatted strings under the
    ''' aliases shown.
    ''' </summary>
    Public Overloads Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)

            MyQuery.Selected(New TField("A", "Video_Id", "Id"))
            MyQuery.Selected(New TField("B", "Video_Nombre", "Nombre"))
            MyQuery.Selected(New TDateTOString(New TField("A", "Video_Fecha_Inicio"), FormatoFechas.ddMMYYYY, "[Fecha Inicial]"))
            MyQuery.Selected(New TDateTOString(New TField("A", "Video_Hora_Inicio"), FormatoFechas.HHmmss, "[Hora Inicial]"))
            MyQuery.Selected(New TDateTOString(New TField("A", "Video_Fecha_Final"), FormatoFechas.ddMMYYYY, "[Fecha Final]"))
            MyQuery.Selected(New TDateTOString(New TField("A", "Video_Hora_Final"), FormatoFechas.HHmmss, "[Hora Final]"))

            MyQuery.From(New TFrom("Video_x_Sucursal", "A", True))
            MyQuery.From(New TFrom("Video", "B", True))


            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            MyQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Rows with Video_Id 0 are excluded, so a zero id never appears in the list.
            MyQuery.Where(New TField("A", "Video_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' These two conditions join B to A on Emp_Id and Video_Id. A Video_x_Sucursal row with
            ' no matching Video row is dropped.
            MyQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MyQuery.Where(New TField("B", "Video_Id"), OperadoresFiltros.Igual, New TField("A", "Video_Id"))

            ' TipoFiltro Id adds an exact Video_Id match, and TipoFiltro name adds a Parecido
            ' match on Video_Nombre. Any other TipoFiltro lists every video of the Sucursal. For
            ' example, Empresa 1, Sucursal 5, TipoFiltro Id and Id 7 return at most the entry for
            ' video 7 at Suc_Id 5.
            If Param.TipoFiltro = TParam.Id Then
                MyQuery.Where(New TField("A", "Video_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.name Then
                MyQuery.Where(New TField("B", "Video_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If


            ' Unlike ListKey, an empty result still returns True, with _Eof set to True. _Cols is
            ' initialized because no single row is loaded from a list.
            If MyQuery.Open Then
                _Eof = (MyQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(MyQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, MyQuery.MSG_Error, "List")
            _MsgError = (MyQuery.MSG_Error)
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Marks which Sucursal rows of the tree from ObtenerNiveles already have Param.Video assigned,
    ''' by setting Activo in _Data.Tables(0). It runs one query per Sucursal row.
    ''' </summary>
    Public Function ObtenerLocalizacionVideoAsociado(Param As ParamFilter) As Boolean

        Try

            ' A False result from ObtenerNiveles is returned as is. _MsgError has already been set
            ' there.
            If ObtenerNiveles(Param) Then
                If Not _Eof Then
                    ' A single query object is cleared and rebuilt for every row instead of being
                    ' created in each pass of the loop.
                    Dim MyQuery2 As New TQuery(_Transaccion.Conexion)
                    For Each Fila As DataRow In _Data.Tables(0).Rows
                        Try
                            MyQuery2.Clear()
                            MyQuery2.Selected(New TField("A", "Video_Id"))
                            MyQuery2.From(New TFrom("Video_X_Sucursal", "A", True))
                            MyQuery2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            ' Suc_id is read from the current tree row. Column lookup in a DataRow
                            ' ignores case, so it finds the Suc_Id column selected by
                            ' ObtenerNiveles.
                            MyQuery2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Suc_id")))
                            MyQuery2.Where(New TField("A", "Video_Id"), OperadoresFiltros.Igual, New TValue(Param.Video))
                            If MyQuery2.Open Then
                                If MyQuery2.RowCount > 0 Then
                                    ' Activo starts False for every row and is only ever set to
                                    ' True here. Given Suc_Id values 2, 4 and 9 where only branch
                                    ' 4 has the video, only the row for 4 ends up True.
                                    Fila.Item("Activo") = True
                                End If
                            Else
                                ' The first failing row stops the loop. Rows already marked keep
                                ' their True values in _Data while the method returns False.
                                Save_Msg(Me, MyQuery2.MSG_Error, "ObtenerLocalizacionVideoAsociado")
                                _MsgError = MyQuery2.MSG_Error
                                Return False
                            End If
                        Catch ex As Exception
                            _MsgError = ex.Message
                            Save_Msg(Me, ex.Message, ex.Source)
                            Return False
                        End Try

                    Next

                End If
                ' Also returns True when the tree is empty (_Eof True). In that case no per-row
                ' queries run.
                Return True
            End If
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the Empresa, Nivel1, Nivel2, Nivel3 and Sucursal chain for Param.Empresa, one row per
    ''' Sucursal. At each level the parent's ids are matched and id 0 is skipped. The result goes to
    ''' _Data.Tables(0) with an extra Activo column for ObtenerLocalizacionVideoAsociado to fill.
    ''' </summary>
    Protected Function ObtenerNiveles(Param As ParamFilter) As Boolean
        Try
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
            ' A constant False selected under the name Activo. It gives every row a column that
            ' can later be set to True.
            MyQuery.Selected(New TValue(False, "Activo"))

            MyQuery.From(New TFrom("Empresa", "A", True))
            MyQuery.From(New TFrom("Nivel1", "B", True))
            MyQuery.From(New TFrom("Nivel2", "C", True))
            MyQuery.From(New TFrom("Nivel3", "D", True))
            MyQuery.From(New TFrom("Sucursal", "E", True))

            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            MyQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MyQuery.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))

            MyQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            MyQuery.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
            MyQuery.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))


            MyQuery.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            MyQuery.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            MyQuery.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            MyQuery.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))

            MyQuery.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            MyQuery.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' Only Sucursal rows whose Suc_CEDI equals Param.EsCedi are included.
            MyQuery.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
            MyQuery.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
            MyQuery.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
            MyQuery.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

            ' Sorting by the names in hierarchy order keeps each level's rows together under their
            ' parent.
            MyQuery.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
            MyQuery.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
            MyQuery.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
            MyQuery.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
            MyQuery.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

            If MyQuery.Open Then
                _Eof = (MyQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add((MyQuery.Data))
                ' ReadOnly is cleared so that ObtenerLocalizacionVideoAsociado can assign Activo
                ' on each row. That assignment would throw if the column arrived read-only.
                _Data.Tables(0).Columns("Activo").ReadOnly = False
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, MyQuery.MSG_Error, "ObtenerNiveles")
            _MsgError = (MyQuery.MSG_Error)

            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. There must be at least one row, which
    ''' ListKey checks before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        Dim Fila As DataRow = _Data.Tables(0).Rows(0)
        ' The key columns are copied without a DBNull check.
        _Cols.Emp_Id = Fila.Item("Emp_Id")
        _Cols.Suc_Id = Fila.Item("Suc_Id")
        _Cols.Video_Id = Fila.Item("Video_Id")
        ' A DBNull in any schedule or Dia column becomes "" instead of being assigned as DBNull.
        _Cols.Fecha_Inicio = IIf(Not (IsDBNull(Fila.Item("Video_Fecha_Inicio"))), Fila.Item("Video_Fecha_Inicio"), "")
        _Cols.Fecha_Final = IIf(Not (IsDBNull(Fila.Item("Video_Fecha_Final"))), Fila.Item("Video_Fecha_Final"), "")
        _Cols.Hora_Inicio = IIf(Not (IsDBNull(Fila.Item("Video_Hora_Inicio"))), Fila.Item("Video_Hora_Inicio"), "")
        _Cols.Hora_Final = IIf(Not (IsDBNull(Fila.Item("Video_Hora_Final"))), Fila.Item("Video_Hora_Final"), "")
        _Cols.Dia1 = IIf(Not (IsDBNull(Fila.Item("Video_Dia1"))), Fila.Item("Video_Dia1"), "")
        _Cols.Dia2 = IIf(Not (IsDBNull(Fila.Item("Video_Dia2"))), Fila.Item("Video_Dia2"), "")
        _Cols.Dia3 = IIf(Not (IsDBNull(Fila.Item("Video_Dia3"))), Fila.Item("Video_Dia3"), "")
        _Cols.Dia4 = IIf(Not (IsDBNull(Fila.Item("Video_Dia4"))), Fila.Item("Video_Dia4"), "")
        _Cols.Dia5 = IIf(Not (IsDBNull(Fila.Item("Video_Dia5"))), Fila.Item("Video_Dia5"), "")
        _Cols.Dia6 = IIf(Not (IsDBNull(Fila.Item("Video_Dia6"))), Fila.Item("Video_Dia6"), "")
        _Cols.Dia7 = IIf(Not (IsDBNull(Fila.Item("Video_Dia7"))), Fila.Item("Video_Dia7"), "")
        Fila = Nothing

    End Sub

    ''' <summary>
    ''' Returns 1 without consulting the table. Insert does not call it and takes Video_Id from
    ''' _Cols.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
