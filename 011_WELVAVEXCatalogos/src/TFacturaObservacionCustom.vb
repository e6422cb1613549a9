''' <summary>
''' Manages the rows of the Factura_Observacion_Custom table, each identified by company, remark
''' (Observ_Id) and custom id, through the record held in Col. Callers fill Col and then call
''' Insert, Modify, Remove, Existe or InactivaCustom, which run commands on the shared transaction
''' connection. ListKey reads one row back into Col through Record_Load, and List fills the
''' inherited dataset for a filter. Failures do not throw: these methods log with Save_Msg, store
''' the text in _MsgError and return False. When the parent remark is flagged as columnar, List also
''' splits each pipe-separated name into a second table with one column per column definition.
''' </summary>
Public Class TFacturaObservacionCustom
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The current record: every command takes its key values from here, so Emp_Id and Observ_Id
    ''' must be set before any call. ListKey and Record_Load overwrite it, and List resets it when
    ''' it ends.
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegFacturaObservacionCustom
    Private Const _Tipo_Multiple As String = "Multiple"
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New WELVAVEX.AccesoTablas.TRegFacturaObservacionCustom()
    End Sub

    ''' <summary>
    ''' The setter replaces the whole record object, so a reference taken earlier does not see later
    ''' loads into this manager.
    ''' </summary>
    Public Property Col() As AccesoTablas.TRegFacturaObservacionCustom
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegFacturaObservacionCustom)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' GetNext_Identity reads Emp_Id and Observ_Id from _Cols, so those must be set before
            ' Insert. The new id is written back into _Cols, so the caller can read it after a
            ' successful insert. If the max query fails, the exception it throws is caught below,
            ' and Insert returns False with that message.
            _Cols.Observ_Custom_Id = GetNext_Identity()

            Dim tIns As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            'Datos Generales
            tIns.Table = "Factura_Observacion_Custom"

            tIns.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            tIns.Into("Observ_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Id))
            tIns.Into("Observ_Custom_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Custom_Id))
            tIns.Into("Observ_Custom_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Custom_Nombre))
            ' New rows always start active; the record's Activo value is not used here.
            tIns.Into("Observ_Activo", New WELVAVEX.AccesoDatos.TValue(True))
            tIns.Into("Observ_Custom_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            If tIns.Execute() Then
                ' After the row is inserted, the parent Factura_Observacion row for the same
                ' company and remark gets the current time in Observ_Ultimo_Carga.
                Dim tUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                tUpdate.Table = "Factura_Observacion"
                tUpdate.SetValue("Observ_Ultimo_Carga", New WELVAVEX.AccesoDatos.TValue(Now))
                tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Observ_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Id))

                If tUpdate.Execute() Then

                End If

                ' The result depends only on the insert; whether the timestamp update succeeded
                ' does not change it.
                Insert = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tIns.MSG_Error, "Insert")

                _MsgError = tIns.MSG_Error
                Insert = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the name and timestamp of the row that matches all three key columns;
    ''' Observ_Activo is left as it is. Success follows Execute's result alone, not a row count,
    ''' unlike Existe.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim tUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            tUpdate.Table = "Factura_Observacion_Custom"

            tUpdate.SetValue("Observ_Custom_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Custom_Nombre))
            tUpdate.SetValue("Observ_Custom_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Observ_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Id))
            tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Observ_Custom_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Custom_Id))

            If tUpdate.Execute() Then
                Modify = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tUpdate.MSG_Error, "Modify")

                _MsgError = tUpdate.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Although it reads as a check, this is an update: any row of the company and remark whose
    ''' name equals Col's name is set active again and restamped. The result is True only when at
    ''' least one row was touched. For example, after InactivaCustom, a call with an existing name
    ''' revives that row and returns True; an unknown name changes nothing and returns False.
    ''' </summary>
    Public Function Existe() As Boolean
        Try
            Dim tUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            tUpdate.Table = "Factura_Observacion_Custom"

            tUpdate.SetValue("Observ_Activo", New WELVAVEX.AccesoDatos.TValue(True))
            tUpdate.SetValue("Observ_Custom_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Observ_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Id))
            tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Observ_Custom_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Custom_Nombre))

            If tUpdate.Execute() Then
                Existe = tUpdate.RowAfected > 0
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tUpdate.MSG_Error, "Existe")

                _MsgError = tUpdate.MSG_Error
                Existe = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Existe = False
        End Try
    End Function

    ''' <summary>
    ''' Physically deletes the one row that matches company, remark and custom id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim tDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            tDelete.Table = "Factura_Observacion_Custom"

            tDelete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            tDelete.Where(New WELVAVEX.AccesoDatos.TField("Observ_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Id))
            tDelete.Where(New WELVAVEX.AccesoDatos.TField("Observ_Custom_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Custom_Id))

            If tDelete.Execute() Then
                Remove = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tDelete.MSG_Error, "Remove")

                _MsgError = tDelete.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' Loads a single row by its full key. On a hit, the result becomes the first table of _Data
    ''' and is copied into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim tSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With tSql
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Observ_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Observ_Custom_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Observ_Custom_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Observ_Activo"))
                .From(New WELVAVEX.AccesoDatos.TFrom("Factura_Observacion_Custom", "A", True))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Observ_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Observ_Custom_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Custom_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        ' Record_Load reads Tables(0).Rows(0), so this result table must be the
                        ' first table in _Data.
                        _Data.Tables.Add(tSql.Data)
                        Record_Load()
                        ListKey = True
                    Else
                        ' An empty result is reported as False with a message, but is not logged
                        ' through Save_Msg, and the record is reset.
                        _Eof = True

                        _MsgError = "No hay datos"
                        _Cols.Initialize()

                        ListKey = False
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tSql.MSG_Error, "ListKey")

                    _MsgError = tSql.MSG_Error
                    ListKey = False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Lists the entries of one company and remark, with columns aliased as Id, Nombre and Activo.
    ''' TipoFiltro chooses an extra filter: Cadena restricts names to the set in Param.Nombre,
    ''' Numerico matches Param.Id, and any other value adds no filter.
    ''' </summary>
    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Try
            Dim tSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim _DatasetName As String = "Vacio"
            With tSql
                .Clear()
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Observ_Custom_Id", "Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Observ_Custom_Nombre", "Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Observ_Activo", "Activo"))
                .From(New WELVAVEX.AccesoDatos.TFrom("Factura_Observacion_Custom", "A", True))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Observ_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Observacion))

                If Param.TipoFiltro = AccesoTablas.TParam.Cadena Then
                    .Where(New WELVAVEX.AccesoDatos.TField("Observ_Custom_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = AccesoTablas.TParam.Numerico Then
                    .Where(New WELVAVEX.AccesoDatos.TField("Observ_Custom_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
                End If

                If .Open Then
                    ' An empty result still returns True; only _Eof marks it as empty.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(tSql.Data)
                    _Data.DataSetName = _DatasetName

                    _MsgError = ""

                    ' Only Observ_Id from Param is set on the parent remark before it is loaded.
                    Dim lObs As New TFacturaObservacion(_Transaccion.Conexion)

                    lObs.Col.Observ_Id = Param.Observacion

                    If lObs.ListKey() Then

                        ' When the parent remark is columnar, a table named "Observacion" is built
                        ' with Observ_Custom_Id, Id and one string column per definition returned
                        ' by TFacturaObservacionColumna.List.
                        If lObs.Col.Observ_Columna Then
                            Dim lObsC As New TFacturaObservacionColumna(_Transaccion.Conexion)
                            Dim dt As New DataTable

                            If lObsC.List(Param) Then
                                dt.Columns.Add(New DataColumn("Observ_Custom_Id", System.Type.GetType("System.Int32")))

                                Dim dtrNew As DataRow
                                Dim strColumna As String

                                ' DataTable.Select compares strings case-insensitively by default,
                                ' so a definition named "Id" or "ID" also matches. In that case no
                                ' separate Id column is added, which avoids a duplicate column
                                ' name.
                                Dim dtrId As DataRow() = lObsC.Data.Tables(0).Select("Nombre = 'id'")

                                If dtrId.Length = 0 Then
                                    dt.Columns.Add(New DataColumn("Id", System.Type.GetType("System.Int32")))
                                End If

                                For Each dtr As DataRow In lObsC.Data.Tables(0).Rows
                                    ' Definition rows become columns in their listed order, and
                                    ' that order also drives how names are split below.
                                    dt.Columns.Add(New DataColumn(dtr("Nombre"), System.Type.GetType("System.String")))
                                Next


                                For Each dtr As DataRow In _Data.Tables(0).Rows
                                    dtrNew = dt.NewRow()

                                    dtrNew("Observ_Custom_Id") = dtr("Id")

                                    ' This writes to the definition column when one is named id,
                                    ' and the split loop below may then overwrite it with a piece
                                    ' of the name.
                                    dtrNew("Id") = dtr("Id")

                                    ' A null name cannot be converted to String here; the
                                    ' exception ends in the Catch, and List returns False.
                                    strColumna = dtr("Nombre")

                                    ' Each definition takes the text before the next pipe. For
                                    ' "A|B|C" with two definitions, Col1 gets "A" and Col2 gets
                                    ' "B", and "C" is dropped. For "A|B" with three definitions,
                                    ' the third column gets "" because the remainder was emptied.
                                    For Each dtrC As DataRow In lObsC.Data.Tables(0).Rows
                                        If strColumna.IndexOf("|") >= 0 Then
                                            dtrNew(dtrC("Nombre")) = strColumna.Substring(0, strColumna.IndexOf("|"))

                                            ' Keeps everything after the first pipe. For "A|B|C"
                                            ' the pipe is at index 1, so the substring starts at 2
                                            ' with length 5 - 2 = 3, giving "B|C".
                                            strColumna = strColumna.Substring(strColumna.IndexOf("|") + 1, Len(strColumna) - (strColumna.IndexOf("|") + 1))
                                        Else
                                            dtrNew(dtrC("Nombre")) = strColumna
                                            strColumna = ""
                                        End If


                                    Next
                                    dt.Rows.Add(dtrNew)
                                Next
                                dt.TableName = "Observacion"
                                _Data.Tables.Add(dt)
                            End If
                        End If
                    End If

                    ' List does not load a record, so _Cols is cleared and no earlier record is
                    ' left behind.
                    _Cols.Initialize()

                    List = True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tSql.MSG_Error, "List")

                    _MsgError = tSql.MSG_Error
                    List = False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Marks every entry of the company and remark inactive, with no id filter. Afterwards, only
    ''' rows revived by Existe or newly inserted are active.
    ''' </summary>
    Public Function InactivaCustom() As Boolean
        Try
            Dim tUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            tUpdate.Table = "Factura_Observacion_Custom"

            tUpdate.SetValue("Observ_Activo", New WELVAVEX.AccesoDatos.TValue(False))

            tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            tUpdate.Where(New WELVAVEX.AccesoDatos.TField("Observ_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Id))

            If tUpdate.Execute() Then
                InactivaCustom = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tUpdate.MSG_Error, "InactivaCustom")

                _MsgError = tUpdate.MSG_Error
                InactivaCustom = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            InactivaCustom = False
        End Try
    End Function

    ''' <summary>
    ''' Expects the five columns that ListKey selects; List's aliased result lacks Emp_Id and would
    ''' not fit. A null name becomes "", but a null Activo is assigned without that guard.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Observ_Id = .Item("Observ_Id")
            _Cols.Observ_Custom_Id = .Item("Observ_Custom_Id")
            _Cols.Observ_Custom_Nombre = IIf(Not IsDBNull(.Item("Observ_Custom_Nombre")), .Item("Observ_Custom_Nombre"), "")
            _Cols.Activo = .Item("Observ_Activo")
        End With
    End Sub

    ''' <summary>
    ''' Numbers are assigned per company and remark as the current maximum plus one, e.g. existing
    ''' ids 1, 2 and 7 give 8. An empty set (MAX returns null) yields 1; a failed query throws.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim tSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With tSql
            .Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Observ_Custom_Id"), "Maximo"))
            .From(New WELVAVEX.AccesoDatos.TFrom("Factura_Observacion_Custom", "A", True))
            .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            .Where(New WELVAVEX.AccesoDatos.TField("A", "Observ_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Observ_Id))
            If .Open Then
                If IsDBNull(tSql.Data.Rows(0).Item("Maximo")) Then
                    GetNext_Identity = 1
                Else
                    GetNext_Identity = tSql.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(tSql.MSG_Error)
            End If
        End With
    End Function
End Class
