' Manages rows of the Tarjeta_Rango table, where each row gives a company's card type a numeric
' range from Rango_Inicial to Rango_Final. Insert and Modify first run a private overlap check
' against the company's stored ranges, and only then build an insert or update through the
' query-builder classes. ListKey loads one row by its three key columns into Col, and Remove uses
' it to learn the row's Consecutivo before deleting the row and writing that value to the deletion
' log. List and Lista_Tarjetas fill the inherited data set for the caller to read, while Lista
' returns typed objects directly. Failures are returned as False or Nothing, with the text left in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Collections.Generic

Public Class TTarjetaRango
    Inherits TManagerTable
    ''' <summary>
    ''' Current record: ListKey and Record_Load fill it, while Insert, Modify and Remove read their
    ''' key and value columns from it, so a caller sets Col before calling those methods.
    ''' </summary>
    Private _Cols As New TRegTarjetaRango
    Private _Bitacora As New WELVAVEX.BITACORASQL.TBitacoraSQL()

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col replaces the record object itself, so later edits made through an old reference
    ''' no longer reach this manager.
    ''' </summary>
    Public Property Col() As TRegTarjetaRango
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTarjetaRango)
            _Cols = value
        End Set
    End Property

#Region "Metodos Generador"

    Public Overrides Function Insert() As Boolean
        Try
            ' The overlap check runs before any write, so the table is not touched when the new
            ' range collides with another range of the same company; the fixed message replaces
            ' any earlier text in _MsgError.
            If Not ValidarInsert() Then
                _MsgError = "El rango asignado presenta conflictos con otros rangos en la base de datos."
                Return False
            End If
            Dim cmd As New TInsert(_Transaccion.Conexion)
            With cmd
                .Table = "Tarjeta_Rango"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
                .Into("Rango_Inicial", New TValue(_Cols.Rango_Inicial))
                .Into("Rango_Final", New TValue(_Cols.Rango_Final))
                ' The update time comes from the clock of the machine running this code (Now), not
                ' from the database server.
                .Into("Tarjeta_Fec_Actualizacion", New TValue(Now))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            If Not ValidarModify() Then
                _MsgError = "El rango asignado presenta conflictos con otros rangos en la base de datos."
                Return False
            End If
            ' Only Rango_Final can change, because Rango_Inicial is one of the three columns that
            ' identify the row; moving the start of a range therefore takes a Remove followed by
            ' an Insert.
            Dim cmd As New TUpdate(_Transaccion.Conexion)
            With cmd
                .Table = "Tarjeta_Rango"
                .SetValue("Rango_Final", New TValue(_Cols.Rango_Final))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))
                .Where(New TField("Rango_Inicial"), OperadoresFiltros.Igual, New TValue(_Cols.Rango_Inicial))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' ListKey reloads the stored row by the same keys so that _Cols.Consecutivo holds that
            ' row's value for the log entry below; its result is not checked.
            ListKey()

            Dim cmd As New TDelete(_Transaccion.Conexion)
            With cmd
                .Table = "Tarjeta_Rango"

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))
                .Where(New TField("Rango_Inicial"), OperadoresFiltros.Igual, New TValue(_Cols.Rango_Inicial))

                If .Execute Then
                    ' The log entry is written only when a row was actually deleted, so a key that
                    ' matches nothing still returns True, with no log entry.
                    If .RowAfected > 0 Then
                        Using bitacora As New TBitTablaBorrar(_Transaccion.Conexion)
                            With bitacora
                                .Col.Tabla_Nombre = "Tarjeta_Rango"
                                .Col.Consecutivo = Me._Cols.Consecutivo
                                ' A failed log insert is thrown into the Catch below, so the
                                ' method returns False even though the delete has already
                                ' executed; nothing in this method undoes it.
                                If Not .Insert Then Throw New Exception(.MSG_Error)
                            End With
                        End Using
                    End If
                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the single row matching Emp_Id, Tarjeta_Id and Rango_Inicial from Col and copies it
    ''' into Col, including Consecutivo, which the other methods never set themselves.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            With cmd
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Tarjeta_Id"))
                .Selected(New TField("A", "Rango_Inicial"))
                .Selected(New TField("A", "Rango_Final"))
                .Selected(New TField("A", "Consecutivo"))

                .From(New TFrom("Tarjeta_Rango", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))
                .Where(New TField("Rango_Inicial"), OperadoresFiltros.Igual, New TValue(_Cols.Rango_Inicial))

                If .Open Then
                    ' With rows found, the data set is cleared before the result is added, so
                    ' Record_Load reads table 0 of this query; with none, the record is reset and
                    ' _Eof set, so Col never keeps the previous record's values.
                    If .RowCount > 0 Then
                        _Eof = False
                        Me.Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the start and end of every range for the company and card type given in Param, into
    ''' the data set.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            With cmd
                .Selected(New TField("A", "Rango_Inicial", "Rango_Inicial"))
                .Selected(New TField("A", "Rango_Final", "Rango_Final"))

                .From(New TFrom("Tarjeta_Rango", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If .Open Then
                    ' Unlike ListKey, an empty result still returns True; callers tell it apart
                    ' through _Eof, and Col is reset because the rows stay in the data set rather
                    ' than in the record.
                    _Eof = (.RowCount <= 0)
                    Me.Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the same ranges as List, as objects instead of a data set: an empty list when
    ''' nothing matches, Nothing when the query fails.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegTarjetaRango)
        Try
            Dim lstCols As New List(Of TRegTarjetaRango)
            Dim cmd As New TQuery(_Transaccion.Conexion)
            With cmd
                .Selected(New TField("A", "Rango_Inicial", "Rango_Inicial"))
                .Selected(New TField("A", "Rango_Final", "Rango_Final"))

                .From(New TFrom("Tarjeta_Rango", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If .Open Then
                    ' Each object carries only the two range columns; Emp_Id, Tarjeta_Id and
                    ' Consecutivo keep their defaults. The row values are read late-bound and
                    ' converted on assignment.
                    lstCols = (From DtRw In .Data.Rows Select New TRegTarjetaRango With {
                                .Rango_Inicial = DtRw("Rango_Inicial"),
                                .Rango_Final = DtRw("Rango_Final")}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return lstCols
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the Tarjeta_Id values of the company's ranges, exposed under the column name Id. With
    ''' TParam.Tarj_Id, Param.Id is treated as a number to look up: for a stored range 100–199 of
    ''' card type 3, Id 150 gives 100 &lt;= 150 and 199 &gt;= 150, so 3 is returned.
    ''' </summary>
    Public Function Lista_Tarjetas(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            With cmd
                .Selected(New TField("A", "Tarjeta_Id", "Id"))

                .From(New TFrom("Tarjeta_Rango", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                ' For any other TipoFiltro no range filter is added, and every range row of the
                ' company is returned.
                Select Case Param.TipoFiltro
                    Case TParam.Tarj_Id
                        .Where(New TField("Rango_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Param.Id))
                        .Where(New TField("Rango_Final"), OperadoresFiltros.MayorOIgual, New TValue(Param.Id))
                End Select

                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Me.Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Rejects a new range if any range of the same company, of any card type, shares at least one
    ''' number with the new range, ends included. For example, with 100–199 stored, 150–250 is
    ''' rejected because 199 lies in it, and 200–300 passes. A failed first query returns False. If
    ''' the second query fails to open, the function ends without a Return and so also yields False.
    ''' </summary>
    Private Function ValidarInsert() As Boolean
        Dim cmd As New TQuery(Me._Transaccion.Conexion)
        With cmd
            .Selected(New TValue(1, "Valor"))
            .From(New TFrom("Tarjeta_Rango", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' First check: stored ranges that share at least one number with the new range.
            .Where(New TField("A", "Rango_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Me._Cols.Rango_Final))
            .Where(New TField("A", "Rango_Final"), OperadoresFiltros.MayorOIgual, New TValue(Me._Cols.Rango_Inicial))
            If .Open Then
                If .RowCount > 0 Then
                    Return False
                Else
                    ' Clearing the builder lets the second query start without the first query's
                    ' selections and filters.
                    .Clear()
                    .Selected(New TValue(1, "Valor"))
                    .From(New TFrom("Tarjeta_Rango", "A", True))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    ' Second check: stored ranges of the company whose Rango_Final lies within the
                    ' new range, ends included.
                    .Where(New TField("A", "Rango_Final"), OperadoresFiltros.MayorOIgual, New TValue(Me._Cols.Rango_Inicial))
                    .Where(New TField("A", "Rango_Final"), OperadoresFiltros.MenorOIgual, New TValue(Me._Cols.Rango_Final))
                    If .Open Then
                        If .RowCount > 0 Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                End If
            Else
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' Uses the same overlap test as the first check in ValidarInsert, but allows one match. The
    ''' row being modified keeps its Rango_Inicial and normally matches itself. For example,
    ''' changing 100–199 to 100–250 while 200–299 is stored returns two rows and is rejected; with
    ''' no other range it returns one and passes.
    ''' </summary>
    Private Function ValidarModify() As Boolean
        Dim cmd As New TQuery(Me._Transaccion.Conexion)
        With cmd
            .Selected(New TValue(1, "Valor"))
            .From(New TFrom("Tarjeta_Rango", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Rango_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Me._Cols.Rango_Final))
            .Where(New TField("A", "Rango_Final"), OperadoresFiltros.MayorOIgual, New TValue(Me._Cols.Rango_Inicial))
            If .Open Then
                Return .RowCount <= 1
            Else
                Return False
            End If
        End With
    End Function

#Region "Metodos Personales"
    ''' <summary>
    ''' Expects _Data to hold at least one table with at least one row, which ListKey ensures before
    ''' calling it; only the first row is copied.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Tarjeta_Id = .Item("Tarjeta_Id")
            _Cols.Rango_Inicial = .Item("Rango_Inicial")
            _Cols.Rango_Final = .Item("Rango_Final")
            _Cols.Consecutivo = .Item("Consecutivo")
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1 without querying the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#End Region

End Class
