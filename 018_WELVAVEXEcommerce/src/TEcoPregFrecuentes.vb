' Reads and writes the frequently asked question rows of the Eco_Articulo_PregFrecuentes table,
' keyed by company, article and question id, through the query builders of the data access layer.
' Insert, Modify, Remove and ListKey all take their keys and values from the shared Col record, so
' callers fill Col before calling them, and ListKey fills Col back through Record_Load. Lista and
' RemoveByArticulo take explicit company and article arguments instead. Every method runs on the
' connection of _Transaccion, and on failure it logs through Save_Msg, stores the text in
' _MsgError and returns False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEcoPregFrecuentes
    Inherits TManagerTable

    ''' <summary>
    ''' The single current record that the keyed methods read their parameters from and that
    ''' Record_Load overwrites.
    ''' </summary>
    Private _Cols As New TRegEcoPregFrecuentes

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Property Col As TRegEcoPregFrecuentes
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoPregFrecuentes)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Adds the Col record as a new row, with its question id computed here, so any PregFrec_Id set
    ''' beforehand is replaced and the new id is left in Col for the caller.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim SQL As New TInsert(_Transaccion.Conexion)

            ' GetNext_Identity throws when its query fails, and the Catch below turns that into a
            ' False result.
            Dim prox As Long = GetNext_Identity

            ' With no questions yet for the company, prox is 1, and when the highest id is 7, prox
            ' is 8; both are kept as is, while a value below 1 would be lowered by one more.
            _Cols.PregFrec_Id = IIf(prox >= 1, prox, prox - 1)

            SQL.Table = "Eco_Articulo_PregFrecuentes"
            SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            SQL.Into("PregFrec_id", New TValue(_Cols.PregFrec_Id))
            SQL.Into("PregFrec_Descripcion", New TValue(_Cols.PregFrec_Descripcion))
            SQL.Into("PregFrec_Nombre", New TValue(_Cols.Nombre))
            SQL.Into("PregFrec_Orden", New TValue(_Cols.PregFrec_Orden))
            ' The update timestamp comes from the local clock of the application, not from the
            ' database.
            SQL.Into("PregFrec_Fec_Actualizacion", New TValue(Now))
            If SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Insert")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every data column of the row whose company and question id match Col, stamping the
    ''' update time as Insert does.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim SQL As New TUpdate(_Transaccion.Conexion)

            SQL.Table = "Eco_Articulo_PregFrecuentes"
            SQL.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
            SQL.SetValue("PregFrec_Descripcion", New TValue(_Cols.PregFrec_Descripcion))
            SQL.SetValue("PregFrec_Nombre", New TValue(_Cols.Nombre))
            SQL.SetValue("PregFrec_Orden", New TValue(_Cols.PregFrec_Orden))
            SQL.SetValue("PregFrec_Fec_Actualizacion", New TValue(Now))

            ' Articulo_Id is written but not filtered on, so the row is found by company and
            ' question id alone and can be moved to another article.
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("PregFrec_id"), OperadoresFiltros.igual, New TValue(_Cols.PregFrec_Id))

            If SQL.Execute = True Then
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Modify")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by company and question id only, so a row is removed whichever article it belongs
    ''' to.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim SQL As New TDelete(_Transaccion.Conexion)

            SQL.Table = "Eco_Articulo_PregFrecuentes"

            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("PregFrec_id"), OperadoresFiltros.igual, New TValue(_Cols.PregFrec_Id))

            If SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Remove")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Looks up one question by company, question id and article, all taken from Col, and loads it
    ''' into Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim SQL As New TQuery(Me._Transaccion.Conexion)

            SQL.Selected(New TField("A", "PregFrec_id"))
            SQL.Selected(New TField("A", "PregFrec_Orden"))
            SQL.Selected(New TField("A", "Articulo_Id"))
            SQL.Selected(New TField("A", "PregFrec_Descripcion"))
            SQL.Selected(New TField("A", "PregFrec_Nombre"))
            SQL.Selected(New TField("A", "Emp_Id"))

            SQL.From(New TFrom("Eco_Articulo_PregFrecuentes", "A", True))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("PregFrec_id"), OperadoresFiltros.igual, New TValue(_Cols.PregFrec_Id))
            SQL.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(_Cols.Articulo_Id))

            If SQL.Open Then
                ' Record_Load reads only the first row of the result, so at most one matching row
                ' ever reaches Col.
                If SQL.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                    Return True
                Else
                    ' An empty result is reported as False with _Eof set and Col reset, so callers
                    ' can tell it apart from a query error only through _Eof or _MsgError.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, SQL.MSG_Error, "ListKey")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every question of one article within one company in a single statement, logging
    ''' failures under the Remove label.
    ''' </summary>
    Public Function RemoveByArticulo(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        Try
            Dim SQL As New TDelete(_Transaccion.Conexion)

            SQL.Table = "Eco_Articulo_PregFrecuentes"

            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
            SQL.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(pArticulo_Id))

            If SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Remove")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the questions of one article as new records holding only id, name, description and
    ''' order; company and article are not copied into them.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegEcoPregFrecuentes)

        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Dim ListaPregFrecuentes As New List(Of TRegEcoPregFrecuentes)

            ' The columns are aliased, and the loop below reads them by those aliases.
            Sql.Selected(New TField("A", "PregFrec_id", "Id"))
            Sql.Selected(New TField("A", "PregFrec_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "PregFrec_Descripcion", "Descripcion"))
            Sql.Selected(New TField("A", "PregFrec_Orden", "Orden"))

            Sql.From(New TFrom("Eco_Articulo_PregFrecuentes", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TValue(pArticulo_Id))

            If Sql.Open() Then
                If Sql.RowCount > 0 Then
                    For Each row As System.Data.DataRow In Sql.Data.Rows
                        Dim Registro As New TRegEcoPregFrecuentes
                        Registro.PregFrec_Id = row("Id")
                        Registro.Nombre = row("Nombre")
                        ' A NULL description becomes an empty string, while a NULL name or order
                        ' would fail the assignment and make the method return Nothing through the
                        ' Catch.
                        Registro.PregFrec_Descripcion = IIf(Not IsDBNull(row("Descripcion")), row("Descripcion"), "")
                        Registro.PregFrec_Orden = row("Orden")
                        ListaPregFrecuentes.Add(Registro)
                    Next
                Else
                    ' An empty result gives Nothing rather than an empty list, the same as a
                    ' failed query, so callers must check for Nothing before iterating.
                    ListaPregFrecuentes = Nothing
                End If
            Else
                ListaPregFrecuentes = Nothing
            End If

            Return ListaPregFrecuentes

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Upserts a list of questions for one company: each item is first updated by company, question
    ''' id and article, and inserted only when that update matched no row.
    ''' </summary>
    Public Function PregFrecuentes_InsertaLDCOM(ByVal pEmp_Id As Integer, _
                                                pListaPregFrecuentes As List(Of TRegArticuloPregFrecuentes)) As Boolean
        Try
            ' One update builder is reused across items, and Clear at the top of each pass drops
            ' the previous item's values and filters.
            Dim SQL As New TUpdate(_Transaccion.Conexion)

            ' A Nothing list throws here and ends in the Catch with False, while an empty list
            ' writes nothing and returns True.
            For Each preg In pListaPregFrecuentes
                SQL.Clear()
                SQL.Table = "Eco_Articulo_PregFrecuentes"
                SQL.SetValue("PregFrec_Descripcion", New TValue(preg.Descripcion))
                ' Only description and order are updated for rows that already exist; name and
                ' update time are left untouched.
                SQL.SetValue("PregFrec_Orden", New TValue(preg.Orden))

                SQL.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
                SQL.Where(New TField("PregFrec_id"), OperadoresFiltros.igual, New TValue(preg.PregFrec_Id))
                SQL.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(preg.Articulo_Id))

                If SQL.Execute = True Then
                    ' RowAfected of zero means no row had this key, so the item is new and gets
                    ' inserted with the same key.
                    If SQL.RowAfected = 0 Then
                        'si no modifico ningún registro entonces hago Insert
                        Dim SQL2 As New TInsert(_Transaccion.Conexion)
                        SQL2.Table = "Eco_Articulo_PregFrecuentes"
                        SQL2.Into("Emp_Id", New TValue(pEmp_Id))
                        SQL2.Into("Articulo_Id", New TValue(preg.Articulo_Id))
                        SQL2.Into("PregFrec_id", New TValue(preg.PregFrec_Id))
                        SQL2.Into("PregFrec_Descripcion", New TValue(preg.Descripcion))
                        SQL2.Into("PregFrec_Orden", New TValue(preg.Orden))
                        ' Processing stops at the first failed insert or update, and items handled
                        ' before it are not undone here.
                        If SQL2.Execute = False Then
                            Save_Msg(Me, SQL2.MSG_Error, "Insert")
                            _MsgError = SQL2.MSG_Error
                            Return False
                        End If
                    End If
                Else
                    Save_Msg(Me, SQL.MSG_Error, "Modify")
                    _MsgError = SQL.MSG_Error
                    Return False
                End If

            Next

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies the first row of the first loaded table into Col, resetting Col first so no field
    ''' keeps a value from an earlier record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.PregFrec_Id = .Item("PregFrec_id")
            _Cols.PregFrec_Orden = .Item("PregFrec_Orden")
            _Cols.Nombre = .Item("PregFrec_Nombre")
            ' NULL descriptions are stored as an empty string so Col never holds DBNull.
            _Cols.PregFrec_Descripcion = IIf(Not IsDBNull(.Item("PregFrec_Descripcion")), .Item("PregFrec_Descripcion"), "")

        End With
    End Sub

    ''' <summary>
    ''' Computes the next question id as the highest id in the company plus one, across all of its
    ''' articles, so ids stay unique per company rather than per article.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "PregFrec_id"), "Maximo"))
        SQL.From(New TFrom("Eco_Articulo_PregFrecuentes", "A", True))
        SQL.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))

        If SQL.Open Then
            ' MAX over no rows yields NULL, which is why a company with no questions starts at 1.
            If IsDBNull(SQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return SQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' This throws instead of returning a flag, so callers need their own exception
            ' handling, as Insert has.
            Throw New Exception(SQL.MSG_Error)
        End If
    End Function
End Class
