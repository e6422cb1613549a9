' Reads and writes the Seg_Horario_Detalle rows, each keyed by Horario_ID, Horario_Dia and
' Horario_Hora_Entrada, using the TRegSegHorarioDetalle held in Col as both input and output. Each
' method builds a statement object on the inherited _Transaccion's connection and executes it. On
' failure it logs through Save_Msg, keeps the text in _MsgError and returns False or Nothing
' rather than throwing. ListKey loads a single row back into Col through Record_Load. List and
' Lista fetch every detail of one schedule joined to Seg_Horario. Guardar_Detalles replaces all
' details of the schedule whose id is in Col.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
''' <summary>
''' Clase TSegHorarioDetalle que permite la gestion de la tabla Seg_Horario_Detalle
''' </summary> 
Public Class TSegHorarioDetalle
    Inherits TManagerTable

    ''' <summary>
    ''' Every write and ListKey filter reads its values from this record, so callers set Col before
    ''' calling them; a lookup that finds nothing resets it through Initialize.
    ''' </summary>
    Dim _Cols As TRegSegHorarioDetalle = New TRegSegHorarioDetalle()

    ''' <summary>
    ''' The connection goes to TManagerTable, and the methods below reach it only through
    ''' _Transaccion.Conexion for every statement they build.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Columnas de la tabla Seg_Horario_Detalle
    ''' </summary>
    Public Property Col() As TRegSegHorarioDetalle
        Get
            Return _Cols
        End Get
        Set(value As TRegSegHorarioDetalle)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one row from Col and stamps Horario_Fec_Actualizacion with the local clock at call
    ''' time; True only when Execute succeeds, otherwise the error is logged under "Insert".
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Mi_Insert As TInsert

            Mi_Insert = New TInsert(_Transaccion.Conexion)
            Mi_Insert.Table = "Seg_Horario_Detalle"
            Mi_Insert.Into("Horario_ID", New TValue(_Cols.Horario_Id))
            Mi_Insert.Into("Horario_Dia", New TValue(_Cols.Dia))
            Mi_Insert.Into("Horario_Hora_Entrada", New TValue(_Cols.Hora_Entrada))
            Mi_Insert.Into("Horario_Hora_Salida", New TValue(_Cols.Hora_Salida))
            Mi_Insert.Into("Horario_Fec_Actualizacion", New TValue(Now))

            If Mi_Insert.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Mi_Insert.MSG_Error, "Insert")
                _MsgError = Mi_Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only Horario_Hora_Salida and the timestamp change, while the other three columns form the
    ''' filter, so moving a row to another day or entry time takes Remove followed by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Mi_Update As TUpdate
            Mi_Update = New TUpdate(_Transaccion.Conexion)
            Mi_Update.Table = "Seg_Horario_Detalle"
            Mi_Update.SetValue("Horario_Hora_Salida", New TValue(_Cols.Hora_Salida))
            Mi_Update.SetValue("Horario_Fec_Actualizacion", New TValue(Now))
            Mi_Update.Where(New TField("Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))
            Mi_Update.Where(New TField("Horario_Dia"), OperadoresFiltros.Igual, New TValue(_Cols.Dia))
            Mi_Update.Where(New TField("Horario_Hora_Entrada"), OperadoresFiltros.Igual, New TValue(_Cols.Hora_Entrada))

            If Mi_Update.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Mi_Update.MSG_Error, "Modify")
                _MsgError = Mi_Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the same three-column key that Modify and ListKey use, so the row removed is
    ''' exactly the one ListKey would load.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Mi_Update As TDelete

            Mi_Update = New TDelete(_Transaccion.Conexion)
            Mi_Update.Table = "Seg_Horario_Detalle"
            Mi_Update.Where(New TField("Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))
            Mi_Update.Where(New TField("Horario_Dia"), OperadoresFiltros.Igual, New TValue(_Cols.Dia))
            Mi_Update.Where(New TField("Horario_Hora_Entrada"), OperadoresFiltros.Igual, New TValue(_Cols.Hora_Entrada))

            If Mi_Update.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Mi_Update.MSG_Error, "Remove")
                _MsgError = Mi_Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one row by the full key taken from Col, with Col overwritten by the first match on
    ''' success.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Mi_Sql As TQuery

            Mi_Sql = New TQuery(_Transaccion.Conexion)

            Mi_Sql.Selected(New TField("A", "Horario_ID"))
            Mi_Sql.Selected(New TField("A", "Horario_Dia"))
            Mi_Sql.Selected(New TField("A", "Horario_Hora_Entrada"))
            Mi_Sql.Selected(New TField("A", "Horario_Hora_Salida"))

            Mi_Sql.From(New TFrom("Seg_Horario_Detalle", "A", True))

            Mi_Sql.Where(New TField("A", "Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))
            Mi_Sql.Where(New TField("A", "Horario_Dia"), OperadoresFiltros.Igual, New TValue(_Cols.Dia))
            Mi_Sql.Where(New TField("A", "Horario_Hora_Entrada"), OperadoresFiltros.Igual, New TValue(_Cols.Hora_Entrada))

            If Mi_Sql.Open Then
                If Mi_Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear empties _Data before the result is added, so Record_Load, which reads
                    ' Tables(0).Rows(0), sees this query's rows and not an earlier result.
                    Clear()
                    _Data.Tables.Add(Mi_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    ' A False return here means no match rather than a database error; callers can
                    ' tell them apart by _Eof being True and _MsgError being "No hay datos".
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Mi_Sql.MSG_Error, "ListKey")
                _MsgError = Mi_Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters only by Param.Id, the schedule id, and returns each detail row together with its
    ''' Seg_Horario name and start and end dates. Unlike ListKey it returns True even when nothing
    ''' matches, signalling that only through _Eof, and it leaves Col initialized rather than
    ''' loaded, so results are read from _Data.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Mi_Sql As TQuery

            Mi_Sql = New TQuery(_Transaccion.Conexion)

            ' An inner join, so a schedule with no detail rows yields no rows at all rather than a
            ' header with empty details.
            Dim mijoin As TJoin = New TJoin(TTipoJoin.Inner, "Seg_Horario_Detalle", "A", True)
            mijoin.Where(New TField("A", "Horario_Id"), OperadoresFiltros.Igual, New TField("B", "Horario_Id"))
            Mi_Sql.Selected(New TField("B", "Horario_ID"))
            Mi_Sql.Selected(New TField("B", "Horario_Nombre"))
            Mi_Sql.Selected(New TField("B", "Horario_Fecha_Inicio"))
            Mi_Sql.Selected(New TField("B", "Horario_Fecha_Final"))
            Mi_Sql.Selected(New TField("A", "Horario_Dia"))
            Mi_Sql.Selected(New TField("A", "Horario_Hora_Entrada"))
            Mi_Sql.Selected(New TField("A", "Horario_Hora_Salida"))
            Mi_Sql.From(New TFrom("Seg_Horario", "B", True))
            Mi_Sql.From(mijoin)
            Mi_Sql.Where(New TField("B", "Horario_ID"), OperadoresFiltros.Igual, New TValue(Param.Id))


            If Mi_Sql.Open Then
                _Eof = (Mi_Sql.RowCount <= 0)
                Clear()

                _Data.Tables.Add(Mi_Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Mi_Sql.MSG_Error, "List")
                _MsgError = Mi_Sql.MSG_Error
                Return False

            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same filter as List but maps each row into a new TRegSegHorarioDetalle holding the
    ''' four detail columns. An empty list means no match, while Nothing means the query or a
    ''' conversion failed, so callers must check for both.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegSegHorarioDetalle)
        Dim _Enumerador As TRegSegHorarioDetalle
        Dim Lista_Resultado As New List(Of TRegSegHorarioDetalle)
        Try

            Dim mijoin As New TJoin(TTipoJoin.Inner, "Seg_Horario", "B", True)
            mijoin.Where(New TField("B", "Horario_Id"), OperadoresFiltros.Igual, New TField("A", "Horario_Id"))

            Dim Mi_Sql As New TQuery(_Transaccion.Conexion)

            Mi_Sql.Selected(New TField("A", "Horario_Id"))
            Mi_Sql.Selected(New TField("A", "Horario_Dia"))
            Mi_Sql.Selected(New TField("A", "Horario_Hora_Entrada"))
            Mi_Sql.Selected(New TField("A", "Horario_Hora_Salida"))

            Mi_Sql.From(New TFrom("Seg_Horario_Detalle", "A", True))
            Mi_Sql.From(mijoin)

            Mi_Sql.Where(New TField("B", "Horario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Mi_Sql.Open Then
                For Each _Fila As DataRow In Mi_Sql.Data.Rows
                    _Enumerador = New TRegSegHorarioDetalle()

                    ' CInt and CDate throw on a DBNull value; the Catch then drops any records
                    ' already mapped and the method returns Nothing.
                    _Enumerador.Horario_Id = CInt(_Fila.Item("Horario_Id"))
                    _Enumerador.Dia = CInt(_Fila.Item("Horario_Dia"))
                    _Enumerador.Hora_Entrada = CDate(_Fila.Item("Horario_Hora_Entrada"))
                    _Enumerador.Hora_Salida = CDate(_Fila.Item("Horario_Hora_Salida"))

                    Lista_Resultado.Add(_Enumerador)
                Next
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Mi_Sql.MSG_Error, "Lista")
                _MsgError = Mi_Sql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

        Return Lista_Resultado
    End Function
    ''' <summary>
    ''' Deletes every row whose Horario_ID equals Col.Horario_Id, then inserts one row per item of
    ''' pDetalles. The item's own Horario_Id is ignored and Col's id is written instead, so Col must
    ''' be set first. A Nothing or empty list leaves the schedule with no details and still returns
    ''' True.
    ''' </summary>
    Public Function Guardar_Detalles(ByVal pDetalles As List(Of TRegSegHorarioDetalle)) As Boolean
        Dim _Insert As TInsert

        Try

            Dim mi_delete As New TDelete(_Transaccion.Conexion)
            mi_delete.Table = "Seg_Horario_Detalle"
            mi_delete.Where(New TField("Horario_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Horario_Id))

            If mi_delete.Execute Then
                If IsNothing(pDetalles) OrElse pDetalles.Count = 0 Then
                    Return True
                End If

                For Each _Fila As TRegSegHorarioDetalle In pDetalles
                    _Insert = New TInsert(_Transaccion.Conexion)

                    _Insert.Table = "Seg_Horario_Detalle"
                    _Insert.Into("Horario_ID", New TValue(_Cols.Horario_Id))
                    _Insert.Into("Horario_Dia", New TValue(_Fila.Dia))
                    _Insert.Into("Horario_Hora_Entrada", New TValue(_Fila.Hora_Entrada))
                    _Insert.Into("Horario_Hora_Salida", New TValue(_Fila.Hora_Salida))
                    _Insert.Into("Horario_Fec_Actualizacion", New TValue(Now))

                    ' The first failing insert returns False at once; for example, with three
                    ' items where the second fails, the delete and the first insert have already
                    ' run, and nothing here undoes them, so what persists depends on the
                    ' surrounding transaction.
                    If Not _Insert.Execute Then
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Insert.MSG_Error, "Insert")
                        _MsgError = _Insert.MSG_Error
                        Return False
                    End If
                Next

                Return True
            Else
                ' Reached only when the delete itself fails, in which case no insert is attempted
                ' and the existing rows are left as they were.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mi_delete.MSG_Error, "Guardar_Detalles")
                _MsgError = mi_delete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills Col from the first row of the first table in _Data; Rows(0) throws on an empty table,
    ''' which is why ListKey calls this only after checking RowCount.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Horario_Id = CInt(.Item("Horario_Id"))
            _Cols.Dia = CInt(.Item("Horario_Dia"))
            _Cols.Hora_Entrada = CDate(.Item("Horario_Hora_Entrada"))
            _Cols.Hora_Salida = CDate(.Item("Horario_Hora_Salida"))

        End With

    End Sub
    ''' <summary>
    ''' Returns the fixed value 1 regardless of table contents; the key columns here come from Col
    ''' rather than a generated identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
End Namespace
