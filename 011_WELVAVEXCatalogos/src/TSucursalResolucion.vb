' Reads and writes rows of the Sucursal_Resolucion table, where each row holds a numbered document
' range for one company, branch and subdocument type and carries a state of PE, AC or IN. Every
' method takes its keys and values from the shared `_Cols` buffer and runs statements built with
' TQuery, TInsert, TUpdate, TDelete or TStoreProcedure on `_Transaccion.Conexion`. The lookup
' methods follow one path: open a query, put the result in `_Data`, let `Record_Load` copy the
' first row into `_Cols`, and set `_Eof` when nothing matched. Failures are logged with
' `Save_Msg`, kept in `_MsgError` and reported as False, -1 or Nothing instead of being thrown to
' the caller. State changes are spread over several methods: `SetNumeroResolucion` makes a PE row
' AC and turns the current AC rows into IN, `SetNumeroResolucionVencida` turns expired rows into
' IN, and `Remove` deletes PE rows and turns AC rows into IN.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports WELVAVEX.AccesoDatos

Public Class TSucursalResolucion
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' The one record buffer that every method shares. Callers fill the key fields (`Emp_Id`,
    ''' `Suc_Id`, `SubDoc_Tipo_Consecutivo`, `Detalle_Id` and so on) before a call. Lookups
    ''' overwrite it through `Record_Load`, and `Insert` writes the new `Detalle_Id` back into it.
    ''' </summary>
    Dim _Cols As New AccesoTablas.TRegSucursalResolucion


    ''' <summary>
    ''' `_Transaccion`, `_Data`, `_Eof` and `_MsgError` are inherited from TManagerTable and are not
    ''' declared here, so the base constructor receives the connection that all later queries run
    ''' on.
    ''' </summary>
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning a new record here swaps the buffer that every following call reads its keys from
    ''' and loads its results into.
    ''' </summary>
    Public Property Col As AccesoTablas.TRegSucursalResolucion
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegSucursalResolucion)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts one row built from `_Cols` and opens no transaction of its own. Any exception,
    ''' including one raised by `GetNext_Identity`, ends in the Catch and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim SQL As New TInsert(_Transaccion.Conexion)


            ' The id is computed and stored in `_Cols` before the insert runs, so after a
            ' successful call the caller can read the new `Detalle_Id` from `Col`. The id is the
            ' branch maximum plus one. With rows 1..12 for this company and branch, the new row
            ' gets 13.
            _Cols.Detalle_Id = GetNext_Identity()

            SQL.Table = "Sucursal_Resolucion"
            SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            SQL.Into("SubDoc_Tipo_Consecutivo", New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            SQL.Into("Detalle_Id", New TValue(_Cols.Detalle_Id))
            SQL.Into("Serie_Id", New TValue(_Cols.Serie_Id))
            SQL.Into("Resolucion_Id", New TValue(_Cols.Resolucion_Id))
            SQL.Into("Resolucion_Fecha", New TValue(_Cols.Resolucion_Fecha))
            ' Passed as a TField so that the text goes into the statement as the server
            ' expression, not as a string value. Both timestamps therefore come from the database
            ' clock.
            SQL.Into("Resolucion_Fec_Ingreso", New TField("GETDATE()"))
            SQL.Into("Resolucion_Doc_Inicio", New TValue(_Cols.Resolucion_Doc_Inicio))
            SQL.Into("Resolucion_Doc_Final", New TValue(_Cols.Resolucion_Doc_Final))
            SQL.Into("Resolucion_Estado", New TValue(_Cols.Resolucion_Estado))
            SQL.Into("Resolucion_Fec_Vencimiento", New TValue(_Cols.Resolucion_Fec_Vencimiento))
            SQL.Into("Resolucion_Tipo_Comprobante_FE", New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))
            SQL.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' The next-number counter starts at the first number of the range. For a range 1..500
            ' the stored value is 1, and a later `Record_Load` reports it as 0 because it
            ' subtracts one.
            SQL.Into("Resolucion_Doc_Sig_Numero", New TValue(_Cols.Resolucion_Doc_Inicio))
            SQL.Into("Resolucion_Establecimiento", New TValue(_Cols.Resolucion_Establecimiento))
            SQL.Into("Resolucion_Punto_Emision", New TValue(_Cols.Resolucion_Punto_Emision))
            SQL.Into("Fec_Ult_Actualizacion", New TField("GETDATE()"))

            ' A failed Execute is logged under the name "Insert", while an exception is logged
            ' under its own Source.
            If SQL.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Insert")
                _MsgError = SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles one row picked by company, branch and `Detalle_Id`, and the action depends on its
    ''' current state. PE rows are deleted, AC rows are set to IN, and rows in any other state are
    ''' left untouched. The method still returns True in that last case and when no row matches.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' The state is read and then changed inside one transaction. Every failure path below
            ' throws, so the Catch rolls the transaction back.
            _Transaccion.BeginTransaction()

            Dim SQL1 As New TQuery(_Transaccion.Conexion)
            Dim SQL2 As TDelete

            SQL1.Selected(New TField("Resolucion_Estado"))
            SQL1.From(New TFrom("Sucursal_Resolucion", True))
            SQL1.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL1.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL1.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

            If SQL1.Open Then

                If SQL1.RowCount > 0 Then
                    ' The stored state is uppercased before the comparison, so a stored "pe" also
                    ' counts as PE. Only a pending row is physically deleted.
                    If SQL1.Data.Rows(0).Item("Resolucion_Estado").ToString.ToUpper = "PE" Then
                        SQL2 = New TDelete(_Transaccion.Conexion)
                        SQL2.Table = "Sucursal_Resolucion"
                        SQL2.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        SQL2.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        SQL2.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

                        If Not SQL2.Execute Then
                            Throw New Exception(SQL2.MSG_Error)
                        End If
                    ElseIf SQL1.Data.Rows(0).Item("Resolucion_Estado").ToString.ToUpper = "AC" Then

                        ' An active row is not deleted. It is set to IN, which keeps the row for
                        ' later lookups.
                        Dim SQL3 As New TUpdate(_Transaccion.Conexion)

                        SQL3.Table = "Sucursal_Resolucion"
                        SQL3.SetValue("Resolucion_Estado", New TValue("IN"))
                        SQL3.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        SQL3.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        SQL3.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

                        If Not SQL3.Execute Then
                            Throw New Exception(SQL3.MSG_Error)
                        End If

                    End If

                End If
            Else
                ' A failed read throws here so that the Catch rolls back and returns False, not
                ' the True that follows.
                Throw New Exception(SQL1.MSG_Error)
            End If

            ' Reached after a delete, after an update, or after no change at all. In every one of
            ' these cases the transaction is committed.
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every non-key column of the row picked by company, branch and `Detalle_Id`.
    ''' `Resolucion_Doc_Sig_Numero` is not in the SET list, so the next-number counter keeps its
    ''' stored value across an edit.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim SQL As New TUpdate(_Transaccion.Conexion)

            SQL.Table = "Sucursal_Resolucion"

            SQL.SetValue("SubDoc_Tipo_Consecutivo", New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            SQL.SetValue("Serie_Id", New TValue(_Cols.Serie_Id))
            SQL.SetValue("Resolucion_Id", New TValue(_Cols.Resolucion_Id))
            SQL.SetValue("Resolucion_Fecha", New TValue(_Cols.Resolucion_Fecha))
            ' Resolucion_Fec_Ingreso is set to its own stored value, so an edit keeps the
            ' original entry time.
            SQL.SetValue("Resolucion_Fec_Ingreso", New TField("Resolucion_Fec_Ingreso"))
            SQL.SetValue("Resolucion_Doc_Inicio", New TValue(_Cols.Resolucion_Doc_Inicio))
            SQL.SetValue("Resolucion_Doc_Final", New TValue(_Cols.Resolucion_Doc_Final))
            SQL.SetValue("Resolucion_Estado", New TValue(_Cols.Resolucion_Estado))
            SQL.SetValue("Resolucion_Fec_Vencimiento", New TValue(_Cols.Resolucion_Fec_Vencimiento))
            SQL.SetValue("Resolucion_Tipo_Comprobante_FE", New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))
            SQL.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            SQL.SetValue("Resolucion_Establecimiento", New TValue(_Cols.Resolucion_Establecimiento))
            SQL.SetValue("Resolucion_Punto_Emision", New TValue(_Cols.Resolucion_Punto_Emision))
            ' The last-update time comes from the server clock through the GETDATE() expression,
            ' as in `Insert`.
            SQL.SetValue("Fec_Ult_Actualizacion", New TField("GETDATE()"))

            ' The key used here is company, branch and `Detalle_Id`, without the subdocument type.
            ' Detalle_Id numbers are taken per company and branch by `GetNext_Identity`.
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

            If SQL.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Modify")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by company, branch and `Detalle_Id` into `_Cols`. `Emp_Id`, `Suc_Id` and
    ''' `Usuario_Id` are not selected and `Record_Load` does not assign them, so after a load they
    ''' hold whatever `Initialize` left in them.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)


            SQL.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            SQL.Selected(New TField("A", "Detalle_Id"))
            SQL.Selected(New TField("A", "Serie_Id"))
            SQL.Selected(New TField("A", "Resolucion_Id"))
            SQL.Selected(New TField("A", "Resolucion_Fecha"))
            SQL.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Final"))
            SQL.Selected(New TField("A", "Resolucion_Estado"))
            SQL.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            SQL.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            ' This column has to be selected because `Record_Load` reads it and subtracts one from
            ' it.
            SQL.Selected(New TField("A", "Resolucion_Doc_Sig_Numero"))
            SQL.Selected(New TField("A", "Resolucion_Establecimiento"))
            SQL.Selected(New TField("A", "Resolucion_Punto_Emision"))

            SQL.From(New TFrom("Sucursal_Resolucion", "A", True))

            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

            If SQL.Open Then

                ' On an empty result, _Eof is set, _Cols is reset and False is returned with
                ' "No hay datos".
                If SQL.RowCount > 0 Then
                    ' The order matters. `Record_Load` reads row 0 of `_Data.Tables(0)`, so
                    ' `_Data` is cleared before the new result is added, and that new table is the
                    ' one read, provided `Clear` empties `_Data`.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns every row for the company and branch in `_Cols` as a new list of records, across all
    ''' subdocument types. The result is Nothing both when nothing matches and when the query fails,
    ''' never an empty list, so callers must check for Nothing and can tell the two cases apart
    ''' through `_MsgError`.
    ''' </summary>
    Public Function Lista() As List(Of AccesoTablas.TRegSucursalResolucion)
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)


            SQL.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            SQL.Selected(New TField("A", "Detalle_Id"))
            SQL.Selected(New TField("A", "Serie_Id"))
            SQL.Selected(New TField("A", "Resolucion_Id"))
            SQL.Selected(New TField("A", "Resolucion_Fecha"))
            SQL.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Final"))
            SQL.Selected(New TField("A", "Resolucion_Estado"))
            SQL.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            SQL.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))

            SQL.Selected(New TField("A", "Resolucion_Establecimiento"))
            SQL.Selected(New TField("A", "Resolucion_Punto_Emision"))


            SQL.From(New TFrom("Sucursal_Resolucion", "A", True))

            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If SQL.Open Then

                If SQL.RowCount > 0 Then
                    ' Each field is assigned straight from a DataRow value. A NULL in any of these
                    ' columns would reach the record as DBNull.
                    Return (From A In SQL.Data.Rows
                            Select New AccesoTablas.TRegSucursalResolucion With {
                             .SubDoc_Tipo_Consecutivo = A("SubDoc_Tipo_Consecutivo"),
                             .Detalle_Id = A("Detalle_Id"),
                             .Serie_Id = A("Serie_Id"),
                             .Resolucion_Id = A("Resolucion_Id"),
                             .Resolucion_Fecha = A("Resolucion_Fecha"),
                             .Resolucion_Fec_Ingreso = A("Resolucion_Fec_Ingreso"),
                             .Resolucion_Doc_Inicio = A("Resolucion_Doc_Inicio"),
                             .Resolucion_Doc_Final = A("Resolucion_Doc_Final"),
                             .Resolucion_Estado = A("Resolucion_Estado"),
                             .Resolucion_Fec_Vencimiento = A("Resolucion_Fec_Vencimiento"),
                             .Resolucion_Tipo_Comprobante_FE = A("Resolucion_Tipo_Comprobante_FE"),
                             .Resolucion_Establecimiento = A("Resolucion_Establecimiento"),
                             .Resolucion_Punto_Emision = A("Resolucion_Punto_Emision")
                            }).ToList
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If

            ' Reached only when the query succeeded but returned no rows.
            Return Nothing

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up rows by company, branch, series and subdocument type. Several rows can match, but
    ''' `Record_Load` copies only the first one into `_Cols`. The full result stays in `_Data`.
    ''' </summary>
    Public Function ListKey_Serie() As Boolean
        Dim resultado As Boolean = True

        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Suc_Id"))
            SQL.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            SQL.Selected(New TField("A", "Detalle_Id"))
            SQL.Selected(New TField("A", "Serie_Id"))
            SQL.Selected(New TField("A", "Resolucion_Id"))
            SQL.Selected(New TField("A", "Resolucion_Fecha"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Final"))
            SQL.Selected(New TField("A", "Resolucion_Estado"))
            SQL.Selected(New TField("A", "Usuario_Id"))
            SQL.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            SQL.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))

            SQL.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Sig_Numero"))
            SQL.Selected(New TField("A", "Resolucion_Establecimiento"))
            SQL.Selected(New TField("A", "Resolucion_Punto_Emision"))

            SQL.From(New TFrom("Sucursal_Resolucion", "A", True))

            ' Here the fields are qualified with alias A, whereas `ListKey` uses bare column
            ' names. Both forms point at the same single table.
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))

            If SQL.Open Then

                If SQL.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                Else
                    ' As in ListKey, an empty result marks _Eof, resets _Cols and returns
                    ' False with "No hay datos".
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    resultado = False
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            resultado = False
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Finds rows in the same company and branch that belong to a different series but use the same
    ''' electronic document type as `_Cols`. With series S1 in `_Cols`, a row of series S2 with the
    ''' same `Resolucion_Tipo_Comprobante_FE` matches, and a row of S1 does not.
    ''' </summary>
    Public Function ListKey_TipoComprobante() As Boolean
        Dim resultado As Boolean = True

        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Suc_Id"))
            SQL.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            SQL.Selected(New TField("A", "Detalle_Id"))
            SQL.Selected(New TField("A", "Serie_Id"))
            SQL.Selected(New TField("A", "Resolucion_Id"))
            SQL.Selected(New TField("A", "Resolucion_Fecha"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Final"))
            SQL.Selected(New TField("A", "Resolucion_Estado"))
            SQL.Selected(New TField("A", "Usuario_Id"))
            SQL.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            SQL.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))

            SQL.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            SQL.Selected(New TField("A", "Resolucion_Doc_Sig_Numero"))
            SQL.Selected(New TField("A", "Resolucion_Establecimiento"))
            SQL.Selected(New TField("A", "Resolucion_Punto_Emision"))

            SQL.From(New TFrom("Sucursal_Resolucion", "A", True))

            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' The Diferente operator keeps out the series being edited, so the rows that remain
            ' are conflicts from other series.
            SQL.Where(New TField("A", "Serie_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Serie_Id))
            SQL.Where(New TField("A", "Resolucion_Tipo_Comprobante_FE"), OperadoresFiltros.Igual, New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))


            If SQL.Open Then

                If SQL.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    resultado = False
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            resultado = False
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns True when any row exists for this company, series and subdocument type, in any
    ''' branch, because `Suc_Id` is not filtered. A failed query also returns False and leaves the
    ''' reason in `_MsgError`.
    ''' </summary>
    Public Function ExisteSerie() As Boolean
        Dim resultado As Boolean = False

        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("A", "Serie_Id"))
            SQL.From(New TFrom("Sucursal_Resolucion", "A", True))

            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
            SQL.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))


            If SQL.Open Then

                ' Only the number of rows is used. The selected `Serie_Id` is never read, and
                ' `_Data` and `_Cols` are left as they were.
                resultado = (SQL.RowCount > 0)
            Else
                Throw New Exception(SQL.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' The row-count version of `ListKey_TipoComprobante`. It returns True when another series in
    ''' the same company and branch already uses this electronic document type. Although `resultado`
    ''' starts as True, both a failed query and an exception make the method return False.
    ''' </summary>
    Public Function ExisteTipoComprobante() As Boolean
        Dim resultado As Boolean = True

        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            SQL.From(New TFrom("Sucursal_Resolucion", "A", True))

            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("A", "Serie_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Serie_Id))
            SQL.Where(New TField("A", "Resolucion_Tipo_Comprobante_FE"), OperadoresFiltros.Igual, New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))


            If SQL.Open Then

                resultado = (SQL.RowCount > 0)
            Else
                Throw New Exception(SQL.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            resultado = False
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Sets `Resolucion_Estado` of one row, picked by company, branch, subdocument type and
    ''' `Detalle_Id`, to the value in `_Cols`. The update is skipped when the state already matches.
    ''' A missing row gives True with no change.
    ''' </summary>
    Public Function Actualiza_Estado() As Boolean
        Try
            ' The read and the conditional update share one transaction, and each exit path either
            ' commits or rolls it back.
            _Transaccion.BeginTransaction()


            Dim SQL1 As New TQuery(_Transaccion.Conexion)
            Dim SQL2 As TUpdate

            SQL1.Selected(New TField("Resolucion_Estado"))
            SQL1.From(New TFrom("Sucursal_Resolucion", True))
            SQL1.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL1.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL1.Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            SQL1.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

            If SQL1.Open Then

                If SQL1.RowCount > 0 Then
                    ' Only the stored side is uppercased. With "PE" stored, a requested "AC"
                    ' triggers the update. A requested "ac" also triggers it and writes the
                    ' lowercase value, because "PE" and "ac" differ.
                    If SQL1.Data.Rows(0).Item("Resolucion_Estado").ToString.ToUpper <> _Cols.Resolucion_Estado Then
                        SQL2 = New TUpdate(_Transaccion.Conexion)

                        SQL2.Table = "Sucursal_Resolucion"
                        SQL2.SetValue("Resolucion_Estado", New TValue(_Cols.Resolucion_Estado))
                        SQL2.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        SQL2.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        SQL2.Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                        SQL2.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))

                        If Not SQL2.Execute Then
                            Throw New Exception(SQL2.MSG_Error)
                        End If
                    End If

                End If
            Else
                ' A failed read rolls back and returns False here without calling `Save_Msg`. Only
                ' an exception is logged.
                _MsgError = SQL1.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the AC row for company, branch and subdocument type into `_Cols`. It returns True when
    ''' at least one AC row exists and False when none does or the query fails.
    ''' </summary>
    Public Function ObtenerSucursalResolucion_Activa() As Boolean
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("B", "Emp_Id"))
            SQL.Selected(New TField("B", "Suc_Id"))
            SQL.Selected(New TField("B", "SubDoc_Tipo_Consecutivo"))
            SQL.Selected(New TField("B", "Resolucion_Estado"))
            SQL.Selected(New TField("B", "Detalle_id"))
            SQL.Selected(New TField("B", "Serie_id"))
            SQL.Selected(New TField("B", "Resolucion_id"))
            SQL.Selected(New TField("B", "Resolucion_Fecha"))
            SQL.Selected(New TField("B", "Resolucion_Doc_Inicio"))
            SQL.Selected(New TField("B", "Resolucion_Doc_Final"))
            SQL.Selected(New TField("B", "Resolucion_Estado"))
            SQL.Selected(New TField("B", "Usuario_id"))
            SQL.Selected(New TField("B", "Resolucion_Fec_Ingreso"))
            SQL.Selected(New TField("B", "Resolucion_Fec_Vencimiento"))

            SQL.Selected(New TField("B", "Resolucion_Tipo_Comprobante_FE"))
            SQL.Selected(New TField("B", "Resolucion_Doc_Sig_Numero"))
            SQL.Selected(New TField("B", "Resolucion_Establecimiento"))
            SQL.Selected(New TField("B", "Resolucion_Punto_Emision"))


            SQL.From(New TFrom("Sucursal_Resolucion", "B", True))

            SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("B", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            ' The literal "AC" is hard-coded. In the other methods of this class it is the state
            ' that `SetNumeroResolucion` assigns and that `Remove` turns into IN.
            SQL.Where(New TField("B", "Resolucion_Estado"), OperadoresFiltros.Igual, New TValue("AC"))


            If SQL.Open Then

                ' `_Data` is replaced and `_Cols` is reset even when nothing matched. After an
                ' empty result, callers see `_Eof` set and a blank buffer, with an empty
                ' `_MsgError`.
                _Eof = (SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                _Cols.Initialize()

                If SQL.RowCount > 0 Then
                    'Solo hay un registro activo
                    Record_Load()
                    Return True
                End If

                ' An empty result returns False with `_MsgError` cleared, which callers can tell
                ' apart from a query failure, where `_MsgError` holds the error text.
                Return False
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "ObtenerSucursalResolucion_Activa")
                _MsgError = SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds PE rows for company, branch and subdocument type that have not reached their expiry
    ''' date. `pCarga` decides whether the first of them is copied into `_Cols`, while the return
    ''' value reports only whether any exist.
    ''' </summary>
    Public Function ObtenerSucursalResolucion_Pendiente(pCarga As Boolean) As Boolean
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TField("B", "Emp_Id"))
            SQL.Selected(New TField("B", "Suc_Id"))
            SQL.Selected(New TField("B", "SubDoc_Tipo_Consecutivo"))
            SQL.Selected(New TField("B", "Resolucion_Estado"))
            SQL.Selected(New TField("B", "Detalle_id"))
            SQL.Selected(New TField("B", "Serie_id"))
            SQL.Selected(New TField("B", "Resolucion_id"))
            SQL.Selected(New TField("B", "Resolucion_Fecha"))
            SQL.Selected(New TField("B", "Resolucion_Doc_Inicio"))
            SQL.Selected(New TField("B", "Resolucion_Doc_Final"))
            SQL.Selected(New TField("B", "Resolucion_Estado"))
            SQL.Selected(New TField("B", "Usuario_id"))
            SQL.Selected(New TField("B", "Resolucion_Fec_Ingreso"))
            SQL.Selected(New TField("B", "Resolucion_Fec_Vencimiento"))

            SQL.Selected(New TField("B", "Resolucion_Tipo_Comprobante_FE"))
            SQL.Selected(New TField("B", "Resolucion_Doc_Sig_Numero"))
            SQL.Selected(New TField("B", "Resolucion_Establecimiento"))
            SQL.Selected(New TField("B", "Resolucion_Punto_Emision"))

            SQL.From(New TFrom("Sucursal_Resolucion", "B", True))

            SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("B", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            SQL.Where(New TField("B", "Resolucion_Estado"), OperadoresFiltros.Igual, New TValue("PE"))
            ' Both sides are turned into yyyyMMdd text, so the time of day is ignored and text
            ' order equals date order. The comparison is strict, so a row that expires today is
            ' excluded.
            SQL.Where(New TDateTOString(New TField("B", "Resolucion_Fec_Vencimiento"), FormatoFechas.YYYYMMdd, ""),
                                        OperadoresFiltros.Mayor,
                                        New TDateTOString(New TField("", "Getdate()"), FormatoFechas.YYYYMMdd, ""))

            ' Sorting by `Detalle_id` makes `Record_Load` pick the pending row with the lowest id.
            SQL.OrdenBy("B", "Detalle_id", TipoOrden.Ascendente)

            If SQL.Open Then

                ' `_Cols` is reset before the pCarga check. With pCarga False the method can
                ' return True while the buffer stays blank and the rows are kept only in `_Data`.
                _Eof = (SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                _Cols.Initialize()

                If SQL.RowCount > 0 Then
                    If pCarga Then
                        Record_Load()
                    End If

                    Return True
                End If

                Return False
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "ObtenerSucursalResolucion_Pendiente")
                _MsgError = SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the branch to another range. Every AC row for the company, branch and subdocument type
    ''' becomes IN, then the row `pDetalle_id` becomes AC, but only if it is currently PE. The
    ''' method opens no transaction, so a caller that needs both updates to succeed or fail together
    ''' must open one around the call.
    ''' </summary>
    Public Function SetNumeroResolucion(ByVal pDetalle_id As Int64) As Boolean
        Dim resultado As Boolean = True

        Try
            Dim SQL As New TUpdate(_Transaccion.Conexion)

            SQL.Table = "Sucursal_Resolucion"
            ' The first update must run before the second. Done the other way round, this filter
            ' would also match the newly activated row and set it back to IN.
            SQL.SetValue("Resolucion_Estado", New TValue("IN"))
            ' This timestamp is the client's `Now()`, passed as a value, whereas `Insert` and
            ' `Modify` use the server's GETDATE().
            SQL.SetValue("Fec_Ult_Actualizacion", New TValue(Now()))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            SQL.Where(New TField("Resolucion_Estado"), OperadoresFiltros.Igual, New TValue("AC"))

            If Not SQL.Execute Then
                Throw New Exception(SQL.MSG_Error)
            End If

            ' The same TUpdate object is reused. `Clear` must drop the previous SET and WHERE
            ' items, or they would combine with the ones added below.
            SQL.Clear()
            SQL.Table = "Sucursal_Resolucion"
            SQL.SetValue("Resolucion_Estado", New TValue("AC"))
            SQL.SetValue("Fec_Ult_Actualizacion", New TValue(Now()))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            SQL.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(pDetalle_id))
            ' Because of the PE filter, a `pDetalle_id` that is already AC, IN or missing changes
            ' nothing in this second update.
            SQL.Where(New TField("Resolucion_Estado"), OperadoresFiltros.Igual, New TValue("PE"))

            If Not SQL.Execute Then
                Throw New Exception(SQL.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            resultado = False
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Sets to IN every AC or IN row for company, branch and subdocument type whose expiry date is
    ''' strictly before today. The date comparison ignores the time of day, as in
    ''' `ObtenerSucursalResolucion_Pendiente`. PE rows are not touched.
    ''' </summary>
    Public Function SetNumeroResolucionVencida(ByVal pDetalle_id As Int64) As Boolean
        Dim resultado As Boolean = True

        Dim estado As String = ""

        ' This text is a ready-made SQL list of quoted states that TConjunto places after the IN
        ' operator.
        estado = "'AC','IN'"

        Try
            Dim SQL As New TUpdate(_Transaccion.Conexion)

            SQL.Table = "Sucursal_Resolucion"
            SQL.SetValue("Resolucion_Estado", New TValue("IN"))
            SQL.SetValue("Fec_Ult_Actualizacion", New TValue(Now()))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            SQL.Where(New TField("Resolucion_Estado"), OperadoresFiltros.En, New TConjunto(estado))
            SQL.Where(New TDateTOString(New TField("Resolucion_Fec_Vencimiento"), FormatoFechas.YYYYMMdd, ""),
                      OperadoresFiltros.Menor,
                      New TDateTOString(New TField("", "Getdate()"), FormatoFechas.YYYYMMdd, ""))

            If Not SQL.Execute Then
                Throw New Exception(SQL.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            resultado = False
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Same numbering as GetNext_Identity, but it catches errors. It returns -1 on a failed query
    ''' or an exception, and 1 for an empty branch. With a maximum of 12 it returns 13.
    ''' </summary>
    Public Function ConsultarMaxDetalleIdResolucion() As Int64
        ' The maximum is taken over company and branch only, the same scope that
        ' `GetNext_Identity` uses.
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
            SQL.From(New TFrom("Sucursal_Resolucion", "A", True))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If SQL.Open Then
                ' MAX over no rows still returns one row holding NULL, so `Rows(0)` always exists
                ' after a successful Open, and the NULL is what marks an empty branch.
                If IsDBNull(SQL.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return SQL.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    Public Function ValidarRangoDocumentosResolucion() As Integer
        Try

            ' This fragment is appended after the Resolucion_Id comparison, so the final
            ' condition is the Resolucion_Id match AND (start inside a row's range OR end
            ' inside it OR the new range enclosing it). Single quotes in Resolucion_Id are doubled to keep the literal
            ' closed. The two document numbers are concatenated as they are, so they must be
            ' numeric.
            Dim Condicion As String = "'" & Replace(_Cols.Resolucion_Id, "'", "''") & "' and " & _
                            "(  ( " & _Cols.Resolucion_Doc_Inicio & " >= A.Resolucion_Doc_Inicio and " & _Cols.Resolucion_Doc_Inicio & "  <= Resolucion_Doc_Final ) " & _
                            "or " & _
                            "(  " & _Cols.Resolucion_Doc_Final & " >= Resolucion_Doc_Inicio and " & _Cols.Resolucion_Doc_Final & " <= Resolucion_Doc_Final  ) " & _
                            "or " & _
                            "(  " & _Cols.Resolucion_Doc_Inicio & " <= Resolucion_Doc_Inicio and " & _Cols.Resolucion_Doc_Final & " >= Resolucion_Doc_Final  ) )"

            Dim SQL As New TQuery(_Transaccion.Conexion)

            ' Returns how many ranges with the same company, branch, subdocument, series and
            ' Resolucion_Id contain either endpoint of the new range or lie inside it. With an
            ' existing 1..100, a new 50..150 counts 1, and 101..150 counts 0. A new 1..200
            ' around an existing 50..100 counts 1. The result is -1 when the
            ' query fails, so callers must tell -1 apart from 0.
            SQL.Selected(New TCount(New TField("A", "Resolucion_Id"), "Maximo"))
            SQL.From(New TFrom("Sucursal_Resolucion", "A", True))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            SQL.Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
            SQL.Where(New TField("A", "Resolucion_Id"), OperadoresFiltros.Igual, New TField(Condicion))

            ' COUNT always returns exactly one row, so `Rows(0)` exists here. A failed Open
            ' returns -1 without calling `Save_Msg`.
            If SQL.Open Then
                Return SQL.Data.Rows(0).Item("Maximo")
            Else
                Return -1
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Calls the stored procedure with company, branch and subdocument type as inputs and ten
    ''' output slots taken from `_Cols`, then reloads the active row into `_Cols`. It returns True
    ''' whenever the procedure runs, even if no AC row is found afterwards.
    ''' </summary>
    Public Function Activa_Resolucion_Sucursal() As Boolean
        'Permite modificar la n de resolucion y si activa y vence el actual
        Try
            Dim Resultado As Boolean = False

            Dim SQL As New TStoreProcedure(_Transaccion.Conexion)

            SQL.SpName = "Activa_Resolucion_Sucursal"
            ' No parameter names are given, so the order of these calls has to match the
            ' procedure's parameter list: the three inputs first, then the outputs.
            SQL.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.INPUT)
            SQL.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.INPUT)
            SQL.Param(New TValue(_Cols.SubDoc_Tipo_Consecutivo), TTipoParamSP.INPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Doc_Sig_Numero), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Serie_Id), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Id), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Fecha), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Fec_Vencimiento), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Doc_Inicio), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Doc_Final), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Tipo_Comprobante_FE), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Establecimiento), TTipoParamSP.OUTPUT)
            SQL.Param(New TValue(_Cols.Resolucion_Punto_Emision), TTipoParamSP.OUTPUT)

            If Not SQL.Execute Then
                Throw New Exception(SQL.MSG_Error)
            End If

            ' The return value is ignored. When no AC row exists, `_Cols` is left blank and `_Eof`
            ' is set while the method still returns True.
            ObtenerSucursalResolucion_Activa()

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in `_Data` into `_Cols`. The caller has to put a non-empty
    ''' result there first, as every caller in this class does. `Emp_Id`, `Suc_Id` and `Usuario_Id`
    ''' are not assigned.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.SubDoc_Tipo_Consecutivo = .Item("SubDoc_Tipo_Consecutivo")
            _Cols.Detalle_Id = .Item("Detalle_Id")
            _Cols.Serie_Id = .Item("Serie_Id")
            _Cols.Resolucion_Id = .Item("Resolucion_Id")
            _Cols.Resolucion_Fecha = .Item("Resolucion_Fecha")
            _Cols.Resolucion_Fec_Ingreso = .Item("Resolucion_Fec_Ingreso")
            _Cols.Resolucion_Fec_Vencimiento = .Item("Resolucion_Fec_Vencimiento")
            _Cols.Resolucion_Doc_Inicio = .Item("Resolucion_Doc_Inicio")
            _Cols.Resolucion_Doc_Final = .Item("Resolucion_Doc_Final")
            _Cols.Resolucion_Estado = .Item("Resolucion_Estado")
            _Cols.Resolucion_Tipo_Comprobante_FE = .Item("Resolucion_Tipo_Comprobante_FE")
            ' The loaded value is one less than the stored counter. A stored 101 becomes 100 in
            ' `_Cols`, and a newly inserted 1..500 range, stored as 1, loads as 0.
            _Cols.Resolucion_Doc_Sig_Numero = .Item("Resolucion_Doc_Sig_Numero") - 1
            _Cols.Resolucion_Establecimiento = .Item("Resolucion_Establecimiento")
            _Cols.Resolucion_Punto_Emision = .Item("Resolucion_Punto_Emision")
        End With
    End Sub

    ''' <summary>
    ''' No Try here: an exception propagates to the caller, which in Insert lands in its Catch.
    ''' A failed Open raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64

        ' Detalle_Id numbers run per company and branch across all subdocument types. A branch
        ' holding ids 1..12 for any subdocuments gets 13 next.
        Dim SQL As New TQuery(_Transaccion.Conexion)

        SQL.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        SQL.From(New TFrom("Sucursal_Resolucion", "A", True))
        SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        SQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))


        If SQL.Open Then
            ' An empty branch gives a NULL maximum, and numbering then starts at 1.
            If IsDBNull(SQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return SQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(SQL.MSG_Error)
        End If

    End Function

End Class
