' Keeps the per-company pricing parameters in the Precio_Parametro table: a minimum and maximum
' cost percentage and a price-review percentage, keyed by Emp_Id. Insert, Modify and Remove build
' their statements from the values in Col and run them on the current transaction's connection.
' ListKey loads the matching row back into Col through Record_Load, while List only fills the
' inherited data set. Every operation catches its own failures, logs them with Save_Msg, keeps the
' text in _MsgError and returns False instead of throwing.
Imports WELVAVEX.AccesoTablas

Public Class TPrecioParametro
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Holds the current row; the write methods read Emp_Id and the three percentages from it, and
    ''' ListKey overwrites it.
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegPrecioParametro = New WELVAVEX.AccesoTablas.TRegPrecioParametro

    Public Property Col As WELVAVEX.AccesoTablas.TRegPrecioParametro
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegPrecioParametro)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro_Fecha_Actualizacion is stamped with the local clock at execution time, not taken
    ''' from Col, so callers cannot set it.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim sql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            sql.Table = "Precio_Parametro"

            sql.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            sql.Into("Parametro_Porcentaje_Minimo_Costo", New WELVAVEX.AccesoDatos.TValue(_Cols.Parametro_Porcentaje_Minimo_Costo))
            sql.Into("Parametro_Porcentaje_Maximo_Costo", New WELVAVEX.AccesoDatos.TValue(_Cols.Parametro_Porcentaje_Maximo_Costo))
            sql.Into("Parametro_Porcentaje_Revision_Precio", New WELVAVEX.AccesoDatos.TValue(_Cols.Parametro_Porcentaje_Revision_Precio))
            sql.Into("Parametro_Fecha_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            If sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "Insert")
                Me._MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Emp_Id is only the filter, never a SET target, so a company's key cannot change here; every
    ''' row with that Emp_Id gets the new percentages and a fresh update timestamp.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            sql.Table = "Precio_Parametro"

            sql.SetValue("Parametro_Porcentaje_Minimo_Costo", New WELVAVEX.AccesoDatos.TValue(_Cols.Parametro_Porcentaje_Minimo_Costo))
            sql.SetValue("Parametro_Porcentaje_Maximo_Costo", New WELVAVEX.AccesoDatos.TValue(_Cols.Parametro_Porcentaje_Maximo_Costo))
            sql.SetValue("Parametro_Porcentaje_Revision_Precio", New WELVAVEX.AccesoDatos.TValue(_Cols.Parametro_Porcentaje_Revision_Precio))
            sql.SetValue("Parametro_Fecha_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            sql.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

            If sql.Execute Then
                Return True
            Else
                ' The log tag is "Update" although the method is Modify, which matters when
                ' searching the saved messages.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "Update")
                Me._MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every row whose Emp_Id equals Col.Emp_Id; only Emp_Id needs to be set beforehand.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            Dim sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            sql.Table = "Precio_Parametro"
            sql.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

            If sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "Remove")
                Me._MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the row for Col.Emp_Id and, on success, copies it into Col so callers can read the
    ''' values through the Col property.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            Dim sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Parametro_Porcentaje_Minimo_Costo"))
            sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Parametro_Porcentaje_Maximo_Costo"))
            sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Parametro_Porcentaje_Revision_Precio"))

            sql.From(New WELVAVEX.AccesoDatos.TFrom("Precio_Parametro", "A", True))
            sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

            If sql.Open Then

                If sql.RowCount > 0 Then

                    ' The old contents are cleared before the new result is added, and Record_Load
                    ' reads Tables(0), so it depends on this result being the first table.
                    _Eof = False

                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Record_Load()

                    Return True
                Else
                    ' An empty result is reported as a failure with the message "No hay datos",
                    ' and Col is reset so it keeps no values from an earlier read.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "ListKey")
                Me._MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only Param.Empresa is used as a filter, and each column is given an explicit alias equal to
    ''' its name, so the result table's column names stay predictable for callers.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Try

            Dim sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id", "Emp_Id"))
            sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Parametro_Porcentaje_Minimo_Costo", "Parametro_Porcentaje_Minimo_Costo"))
            sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Parametro_Porcentaje_Maximo_Costo", "Parametro_Porcentaje_Maximo_Costo"))
            sql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Parametro_Porcentaje_Revision_Precio", "Parametro_Porcentaje_Revision_Precio"))

            sql.From(New WELVAVEX.AccesoDatos.TFrom("Precio_Parametro", "A", True))
            sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"),
                            WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))


            If sql.Open Then
                ' A query with no rows still returns True; _Eof is the only sign of an empty
                ' result.
                _Eof = If(sql.RowCount > 0, False, True)
                Clear()
                _Data.Tables.Add(sql.Data)
                Me._MsgError = ""
                ' Col is reset rather than loaded, so callers of List must read the rows from the
                ' data set, not from Col.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "List")
                Me._MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table into Col after resetting it, so any value not read
    ''' here is left at its initialized state.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Parametro_Porcentaje_Minimo_Costo = .Item("Parametro_Porcentaje_Minimo_Costo")
            _Cols.Parametro_Porcentaje_Maximo_Costo = .Item("Parametro_Porcentaje_Maximo_Costo")
            _Cols.Parametro_Porcentaje_Revision_Precio = .Item("Parametro_Porcentaje_Revision_Precio")
        End With

    End Sub

    ''' <summary>
    ''' Returns one more than the highest Politica_Id stored for Col.Emp_Id; if the highest is 4 the
    ''' result is 5.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        sql.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Politica_Id"), "Maximo"))
        sql.From(New WELVAVEX.AccesoDatos.TFrom("Precio_Parametro", "A", True))
        sql.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

        If sql.Open() Then

            ' MAX over no matching rows gives one row holding DBNull, so a company with no rows
            ' starts at 1.
            If IsDBNull(sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return sql.Data.Rows(0).Item("Maximo") + 1
            End If

        Else
            ' A failed query also yields 1 and logs nothing, so a failure looks the same as a
            ' company with no rows.
            Return 1
        End If

    End Function

End Class
