' Keeps rows of the Inv_Demanda table in step with the state inherited from TManagerTable: the
' current record in _Cols, the DataSet in _Data, the connection in _Transaccion, and _MsgError and
' _Eof. Insert writes every row of the first table in _Data and takes the company and branch from
' _Cols. ListKey loads one record by Demanda_Id into _Cols through Record_Load. List replaces
' _Data with a filtered table that carries article names. Failures are passed to Save_Msg, copied
' into _MsgError and returned as False; only GetNext_Identity throws.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


''' <summary>
''' Logs, per company and branch, requested item quantities that could not be supplied. Records
''' are inserted, listed, read, changed and removed here.
''' </summary>
Public Class TDemanda
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record. Modify, Remove and ListKey read it. Record_Load fills it. Insert reads only
    ''' Emp_Id and Suc_Id from it.
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegDemanda

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegDemanda()
    End Sub


    Public Property Col As WELVAVEX.AccesoTablas.TRegDemanda
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegDemanda)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the columns Codigo, Cantidad and Usuario from each row, the same names List produces.
    ''' If _Data is Nothing or holds no rows, it writes nothing and returns True.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Fila As DataRow

            If Not IsNothing(_Data) Then
                If _Data.Tables.Count > 0 Then
                    If _Data.Tables(0).Rows.Count > 0 Then
                        ' One statement object serves every row. It is cleared after each
                        ' successful execute so that the next row's values do not add to the
                        ' previous ones.
                        Dim sql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                        For Each Fila In _Data.Tables(0).Rows
                            sql.Table = "Inv_Demanda"
                            sql.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                            sql.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
                            sql.Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(Fila("Codigo")))
                            sql.Into("Demanda_Cantidad", New WELVAVEX.AccesoDatos.TValue(Fila("Cantidad")))
                            sql.Into("Demanda_Usuario", New WELVAVEX.AccesoDatos.TValue(Fila("Usuario")))
                            ' Now() is taken once per row, so rows inserted in one call can get
                            ' slightly different timestamps.
                            sql.Into("Demanda_Fecha", New WELVAVEX.AccesoDatos.TValue(Now()))

                            If sql.Execute Then
                                sql.Clear()
                            Else
                                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "Insert")
                                _MsgError = sql.MSG_Error
                                ' Stops at the first failed row. Rows before it have already been
                                ' executed on the connection.
                                Return False
                            End If
                        Next

                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records are keyed by Demanda_Id alone.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            sql.Table = "Inv_Demanda"
            ' Emp_Id, Suc_Id and Demanda_Fecha are not updated, so the record keeps its original
            ' company, branch and date.
            sql.SetValue("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
            sql.SetValue("Demanda_Cantidad", New WELVAVEX.AccesoDatos.TValue(_Cols.Cantidad))
            sql.SetValue("Demanda_Usuario", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario))
            sql.Where(New WELVAVEX.AccesoDatos.TField("Demanda_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Demanda_Id))
            If sql.Execute Then Return True
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "Modify")
            _MsgError = sql.MSG_Error
            Return False
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            sql.Table = "Inv_Demanda"
            sql.Where(New WELVAVEX.AccesoDatos.TField("Demanda_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Demanda_Id))
            If sql.Execute Then Return True
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "Remove")
            _MsgError = sql.MSG_Error
            Return False
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False both on a query failure and when no row matches. If no row matches, _Eof is
    ''' True and _Data and _Cols are left unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "*"))
            sql.From(New TFrom("Inv_Demanda", "A", True))
            sql.Where(New TField("A", "Demanda_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Demanda_Id))
            If Not sql.Open Then
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "ListKey")
                _MsgError = sql.MSG_Error
                Return False
            End If
            MyBase._Eof = sql.RowCount <= 0
            If MyBase._Eof Then Return False
            ' Record_Load reads Tables(0), so the query result is added right after Clear().
            Call Clear()
            MyBase._Data.Tables.Add(sql.Data)
            Record_Load()
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when nothing matches, so callers must check _Eof. Afterwards _Cols is
    ''' reset and does not describe any listed row.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)

            With sql

                .Selected(New TField("A", "Demanda_Id", "Id"))
                .Selected(New TField("A", "Articulo_Id", "Codigo"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))

                .Selected(New TField("A", "Demanda_Cantidad", "Cantidad"))
                .Selected(New TField("A", "Demanda_Fecha", "Fecha"))

                .Selected(New TField("A", "Demanda_Usuario", "Usuario"))


                .From(New TFrom("Inv_Demanda", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))


                ' These two conditions join each demand row to its article within the same
                ' company. A demand whose article has no Articulo_Info row is left out of the
                ' result.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))


                ' Newest demands come first. Rows with the same date are ordered by article name.
                .OrdenBy("A", "Demanda_Fecha", TipoOrden.Descendente)
                .OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)

            End With


            If sql.Open Then
                MyBase._Eof = sql.RowCount <= 0

                Call Clear()

                ' The table is named "Negados" and has the columns Id, Codigo, Nombre, Cantidad,
                ' Fecha and Usuario.
                sql.Data.TableName = "Negados"
                MyBase._Data.Tables.Add(sql.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error

                Return False
            End If


        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the first row of the first table. ListKey calls it only after confirming that at least
    ''' one row exists. A DBNull in a numeric or date column makes the conversion throw, and
    ''' ListKey's Catch handles the exception.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        Dim row As DataRow = MyBase._Data.Tables(0).Rows(0)

        _Cols.Demanda_Id = CLng(row("Demanda_Id"))
        _Cols.Emp_Id = CInt(row("Emp_Id"))
        _Cols.Suc_Id = CInt(row("Suc_Id"))
        _Cols.Articulo_Id = CStr(row("Articulo_Id"))
        _Cols.Cantidad = CDbl(row("Demanda_Cantidad"))
        _Cols.Fecha = CDate(row("Demanda_Fecha"))
        _Cols.Usuario = CStr(row("Demanda_Usuario"))

    End Sub


    ''' <summary>
    ''' Takes the maximum Demanda_Id over the whole table, across all companies and branches. For
    ''' example, a maximum of 41 gives 42, and an empty table gives a DBNull maximum, so the result
    ''' is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim sql As WELVAVEX.AccesoDatos.TQuery

        sql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        With sql
            .Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Demanda_Id"), "Maximo"))

            .From(New WELVAVEX.AccesoDatos.TFrom("Inv_Demanda", "A", True))

        End With

        If sql.Open Then

            If IsDBNull(sql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CLng(sql.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "GetNext_Identity")
            _MsgError = sql.MSG_Error
            ' Throws instead of returning a value, because there is no sensible identity to return
            ' when the query fails.
            Throw New Exception(sql.MSG_Error)
        End If

    End Function


End Class
