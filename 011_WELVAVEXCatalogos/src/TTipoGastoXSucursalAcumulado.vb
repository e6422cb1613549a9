''' <summary>
''' Maps the Tipo_Gasto_X_Sucursal_Acumulado table onto the single record held in Col, building
''' insert, update, delete and select statements with the data-access query builders on the
''' connection of the inherited _Transaccion. Callers fill Col's four key fields (Emp_id,
''' TipoGasto_Id, Suc_Id, Periodo) before calling Modify, Remove, ListKey or List, because each of
''' their filters is built from those values. ListKey loads the matching row back into Col through
''' Record_Load, while List leaves the result set in the inherited _Data and resets Col. Insert,
''' Modify, Remove, ListKey and List report failure by returning False, logging through Save_Msg and
''' storing the text in _MsgError instead of throwing.
''' </summary>
Public Class TTipoGastoXSucursalAcumulado
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The one working record: its key fields are the input for every write and filter, its other
    ''' fields are the values written, and ListKey overwrites it with the row read back.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegTipoGastoXSucursalAcumulado

    ''' <summary>
    ''' The setter replaces the instance, so later calls read and fill whichever object was last
    ''' assigned here.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegTipoGastoXSucursalAcumulado
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegTipoGastoXSucursalAcumulado)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The queries below take their connection from _Transaccion.Conexion, not from pConexion
    ''' directly.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Writes all seven columns, including the four key columns, so Col must hold the full key;
    ''' three property names map to columns carrying the TGS_ prefix (MontoMaximo goes to
    ''' TGS_MontoMaximo).
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim query As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            query.Table = "Tipo_Gasto_X_Sucursal_Acumulado"

            query.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            query.Into("TipoGasto_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.TipoGasto_Id))
            query.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            query.Into("Periodo", New WELVAVEX.AccesoDatos.TValue(_Cols.Periodo))
            query.Into("TGS_MontoMaximo", New WELVAVEX.AccesoDatos.TValue(_Cols.MontoMaximo))
            query.Into("TGS_MontoAcumulado", New WELVAVEX.AccesoDatos.TValue(_Cols.MontoAcumulado))
            query.Into("TGS_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(_Cols.Fec_Actualizacion))

            If query.Execute Then
                Return True
            Else
                ' On a failed Execute the builder's own error text is both logged under the tag
                ' "Insert" and kept in _MsgError for the caller.
                LD.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Insert")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            LD.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates only the three non-key columns; the four key fields of Col only choose the row and
    ''' are never changed. Errors are logged under the tag "Update", not "Modify".
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim query As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            query.Table = "Tipo_Gasto_X_Sucursal_Acumulado"

            query.SetValue("TGS_MontoMaximo", New WELVAVEX.AccesoDatos.TValue(_Cols.MontoMaximo))
            query.SetValue("TGS_MontoAcumulado", New WELVAVEX.AccesoDatos.TValue(_Cols.MontoAcumulado))
            query.SetValue("TGS_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(_Cols.Fec_Actualizacion))


            ' Four equality filters, one per key column, built from the current values of Col.
            query.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            query.Where(New WELVAVEX.AccesoDatos.TField("TipoGasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.TipoGasto_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Periodo))

            If query.Execute Then
                Return True
            Else
                LD.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Update")
                _MsgError = query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            LD.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same four key filters as Modify; the non-key fields of Col play no part.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim query As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            query.Table = "Tipo_Gasto_X_Sucursal_Acumulado"

            query.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            query.Where(New WELVAVEX.AccesoDatos.TField("TipoGasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.TipoGasto_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Periodo))


            If query.Execute Then
                Return True
            Else
                LD.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Remove")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            LD.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the row for the key held in Col and, when found, copies it into Col so the caller
    ''' can read its amounts and date.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoGasto_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Periodo"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TGS_MontoMaximo"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TGS_MontoAcumulado"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TGS_Fec_Actualizacion"))
            query.From(New WELVAVEX.AccesoDatos.TFrom("Tipo_Gasto_X_Sucursal_Acumulado", "A", True))

            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoGasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.TipoGasto_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Periodo))

            ' Clear runs before the new table is added so that Tables(0) in Record_Load is this
            ' query's result; if several rows matched, only the first is loaded.
            If query.Open Then
                If query.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(query.Data)
                    Record_Load()
                    Return True
                Else
                    ' With no rows, _Eof is set and Col is reset, so the key values the caller
                    ' entered are lost and must be set again before another call.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' When Open fails, _Eof and _Data keep their previous state and Col keeps the key
                ' values.
                LD.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "ListKey")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            LD.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same four-key filter as ListKey but keeps the whole result in _Data instead of
    ''' loading Col.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoGasto_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Periodo"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TGS_MontoMaximo"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TGS_MontoAcumulado"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TGS_Fec_Actualizacion"))
            query.From(New WELVAVEX.AccesoDatos.TFrom("Tipo_Gasto_X_Sucursal_Acumulado", "A", True))

            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoGasto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.TipoGasto_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Periodo))
            If query.Open Then
                ' Unlike ListKey, an empty result still returns True: with RowCount 0, _Eof
                ' becomes True and the empty table is stored, so callers must test the end-of-data
                ' flag rather than the return value.
                _Eof = (query.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(query.Data)
                _MsgError = ""
                ' Col is reset after the query, so the key values used as filters are cleared once
                ' the rows are in _Data.
                _Cols.Initialize()
                Return True
            Else
                LD.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "List")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            LD.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires _Data.Tables(0) to hold at least one row; ListKey calls it only after RowCount &gt;
    ''' 0 and Clear.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first so that no value from an earlier record remains in Col if an
        ' assignment below throws.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            ' Each Item value is an Object assigned straight to the typed property, relying on
            ' Visual Basic's implicit conversion.
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.TipoGasto_Id = .Item("TipoGasto_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Periodo = .Item("Periodo")
            _Cols.MontoMaximo = .Item("TGS_MontoMaximo")
            _Cols.MontoAcumulado = .Item("TGS_MontoAcumulado")
            _Cols.Fec_Actualizacion = .Item("TGS_Fec_Actualizacion")
        End With
    End Sub
    ''' <summary>
    ''' Always returns 0, so no key is generated here; Insert writes whatever key values the caller
    ''' placed in Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

End Class
