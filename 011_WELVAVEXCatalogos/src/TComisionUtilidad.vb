' Keeps the Comision_Utilidad rows through the table manager base class. Each row is keyed by
' company, range and category, and holds a percentage plus a last-update timestamp. A single
' record lives in the Col property: callers fill its key fields, then call Insert, Modify, Remove
' or ListKey, and ListKey refills that record from the database through Record_Load. List and
' Lista read all rows of one company: List puts them into the inherited data set and Lista returns
' them as a list of records. Inserta_X_Categoria replaces all rows of one category in a single
' transaction, calling the private delete helper first.
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Torverix
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos


Public Class TComisionUtilidad
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' _Cols is the current record. Every write and key lookup reads its fields, so Emp_Id,
    ''' Rango_Id and Categoria_Id must be set before those calls.
    ''' </summary>
    Private _Cols As New TRegComisionUtilidad()
    Public Property Col() As TRegComisionUtilidad
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegComisionUtilidad)
            _Cols = value
        End Set
    End Property

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Writes the current record as a new row inside its own transaction. The update date comes
    ''' from the local clock, not from Col.Fec_Actualizacion. Any failure, including a False from
    ''' Execute, is logged, kept in _MsgError and rolled back, and the method then returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
      
        Try
            _Transaccion.BeginTransaction()

            Dim InsertSql As New TInsert(_Transaccion.Conexion)
            InsertSql.Table = "Comision_Utilidad"
            InsertSql.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            InsertSql.Into("Rango_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Rango_Id))
            InsertSql.Into("Categoria_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
            InsertSql.Into("Comision_Porcentaje", New WELVAVEX.AccesoDatos.TValue(_Cols.Porcentaje))
            InsertSql.Into("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            If InsertSql.Execute Then
                InsertSql.Clear()
            Else
                ' Throwing here sends a failed Execute down the same log-and-rollback path as an
                ' unexpected exception.
                Throw New Exception(InsertSql.MSG_Error)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the percentage and timestamp of the row matching all three key fields; the key
    ''' columns themselves are never rewritten. It runs on the transaction's connection without
    ''' beginning or committing a transaction itself. A False from Execute and an exception both end
    ''' in the log, in _MsgError and in a False result.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Update As New TUpdate(_Transaccion.Conexion)
            Update.Table = "Comision_Utilidad"
            Update.SetValue("Comision_Porcentaje", New WELVAVEX.AccesoDatos.TValue(_Cols.Porcentaje))
            Update.SetValue("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Rango_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Categoria_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))

            If Update.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Update")
                _MsgError = Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same three-field key as Modify, with the same logging and False-on-error
    ''' handling.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)
            Delete.Table = "Comision_Utilidad"

            Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Delete.Where(New WELVAVEX.AccesoDatos.TField("Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Rango_Id))
            Delete.Where(New WELVAVEX.AccesoDatos.TField("Categoria_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))

            If Delete.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "Remove")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the row for the key held in Col. When it is found, the inherited data is cleared,
    ''' the result becomes table 0, and Record_Load copies its first row into Col, overwriting the
    ''' percentage and date. When it is not found, _Eof is set, _MsgError gets a fixed message and
    ''' Col is reset by Initialize, which also drops the key the caller had set.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Rango_Id"))
            Query.Selected(New TField("A", "Categoria_Id"))
            Query.Selected(New TField("A", "Comision_Porcentaje"))
            Query.Selected(New TField("A", "Comision_Fec_Actualizacion"))

            Query.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Utilidad", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Rango_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rango_Id))
            Query.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            If Query.Open Then

                If Query.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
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
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows of Param.Empresa into the inherited data set without filling Col. An empty
    ''' result still returns True, and _Eof then signals that no rows came back. Col is reset by
    ''' Initialize, so callers must read the rows from the data set rather than from Col.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Rango_Id"))
            Query.Selected(New TField("A", "Categoria_Id"))
            Query.Selected(New TField("A", "Comision_Porcentaje"))

            Query.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Rango", "A", True))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Utilidad", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))


            If Query.Open Then
                ' A RowCount of 0 gives _Eof = True, and a RowCount of 3 gives False.
                _Eof = Query.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the rows of one category. It first deletes every row with Col's Emp_Id and
    ''' Categoria_Id, then inserts one row per list item. Each inserted row takes Emp_Id from Col,
    ''' while Rango_Id, Categoria_Id and Porcentaje come from the item. Everything runs in one
    ''' transaction, so a failure at any step also rolls back the delete and leaves the old rows in
    ''' place.
    ''' </summary>
    Public Function Inserta_X_Categoria(ByVal pUtilidades As List(Of TRegComisionUtilidad)) As Boolean
        Try

            _Transaccion.BeginTransaction()
            If Eliminar_Utilidades_Categoria() Then

                ' One TInsert is reused for every item; Clear after each successful Execute
                ' empties the previous row's columns before the next Into calls.
                Dim Insert As New TInsert(_Transaccion.Conexion)

                ' An empty list still commits the delete, leaving the category with no rows for
                ' that company.
                For Each item As TRegComisionUtilidad In pUtilidades
                    Insert.Table = "Comision_Utilidad"
                    Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    Insert.Into("Rango_Id", New WELVAVEX.AccesoDatos.TValue(item.Rango_Id))
                    Insert.Into("Categoria_Id", New WELVAVEX.AccesoDatos.TValue(item.Categoria_Id))
                    Insert.Into("Comision_Porcentaje", New WELVAVEX.AccesoDatos.TValue(item.Porcentaje))
                    Insert.Into("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                    If Insert.Execute Then
                        Insert.Clear()
                    Else
                        Throw New Exception(Insert.MSG_Error)
                    End If
                Next
            Else
                ' The helper has already stored its error text in _MsgError, so rethrowing it
                ' carries the same message into the rollback path.
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of Param.Empresa as new records that carry only Rango_Id, Categoria_Id and
    ''' Porcentaje. No rows give an empty list, while a failed query or a conversion error gives
    ''' Nothing, so callers must tell the two cases apart.
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegComisionUtilidad)
        Try
            Dim Result = New List(Of TRegComisionUtilidad)
            Dim Query = New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Rango_Id"))
            Query.Selected(New TField("A", "Categoria_Id"))
            ' The alias "Porcentaje" is the column name that the mapping below reads.
            Query.Selected(New TField("A", "Comision_Porcentaje", "Porcentaje"))

            Query.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Utilidad", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Query.Open Then
                Result = (From n In Query.Data.Rows.Cast(Of System.Data.DataRow)()
                          Let Item = New TRegComisionUtilidad() With {
                              .Rango_Id = n.Item("Rango_Id"),
                              .Categoria_Id = n.Item("Categoria_Id"),
                              .Porcentaje = n.Item("Porcentaje")
                          }
                              Select Item).ToList()
            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Return Result
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of table 0 into Col, so ListKey must first have added a non-empty table. Each
    ''' assignment relies on Visual Basic's implicit conversion from the column value.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)

            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Rango_Id = .Item("Rango_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            _Cols.Porcentaje = .Item("Comision_Porcentaje")
            _Cols.Fec_Actualizacion = .Item("Comision_Fec_Actualizacion")

        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#Region "Privadas"
    ''' <summary>
    ''' Deletes by company and category only, ignoring Rango_Id, so rows for every range of that
    ''' category go. It runs on the transaction's connection without committing, which leaves commit
    ''' or rollback to Inserta_X_Categoria. On failure it returns False with _MsgError set rather
    ''' than throwing.
    ''' </summary>
    Private Function Eliminar_Utilidades_Categoria() As Boolean
        Try

            Dim Delete As New TDelete(_Transaccion.Conexion)
            Delete.Table = "Comision_Utilidad"
            Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Delete.Where(New WELVAVEX.AccesoDatos.TField("Categoria_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))

            If Delete.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "Eliminar_Utilidades_Categoria")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Eliminar_Utilidades_Categoria")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    

End Class
