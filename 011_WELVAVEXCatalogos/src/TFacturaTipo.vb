' Keeps the rows of the Factura_Tipo table for one company at a time, built on the TManagerTable
' base and its shared connection. The current record lives in _Cols (exposed as Col): Insert,
' Modify, Remove and ListKey read their key and values from it, and ListKey refills it through
' Record_Load. List puts a display table into _Data, while Lista returns typed records instead.
' Each public method catches its own errors, stores the text in _MsgError, reports it through
' Save_Msg and returns False or Nothing rather than throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TFacturaTipo
    Inherits TManagerTable

    ''' <summary>
    ''' Shared between calls, so the caller must set Emp_id (and Factura_Tipo_id for Modify, Remove
    ''' and ListKey) on Col before calling.
    ''' </summary>
    Dim _Cols As TRegFacturaTipo

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' A fresh record means Col is usable right after construction without assigning one.
        _Cols = New TRegFacturaTipo
    End Sub
    Public Property Col As TRegFacturaTipo
        Get
            Col = _Cols
        End Get
        Set(value As TRegFacturaTipo)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Emp_id must already be set, because the new id is numbered within that company; after
    ''' success Col holds the id that was written.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Q As New TInsert(_Transaccion.Conexion)
            ' Overwrites any id the caller put in Col; if GetNext_Identity throws, the Catch below
            ' turns it into a False result with the message kept.
            _Cols.Factura_Tipo_id = GetNext_Identity()
            Q.Table = "Factura_Tipo"
            Q.Into("Emp_id", New TValue(_Cols.Emp_id))
            Q.Into("Factura_Tipo_id", New TValue(_Cols.Factura_Tipo_id))
            Q.Into("Factura_Tipo_Nombre", New TValue(_Cols.Tipo_Nombre))
            Q.Into("Factura_Tipo_Local", New TValue(_Cols.Es_Local))
            Q.Into("Factura_Tipo_Fec_Actualizacion", New TValue(Now))
            If Q.Execute Then
                Insert = True
            Else
                Save_Msg(Me, Q.MSG_Error, "Insert")
                _MsgError = Q.MSG_Error
                Insert = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Only name, local flag and timestamp change; Emp_id and Factura_Tipo_id appear only in the
    ''' WHERE clause, so a row's key cannot be changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Q As New TUpdate(_Transaccion.Conexion)
            Q.Table = "Factura_Tipo"
            Q.SetValue("Factura_Tipo_Nombre", New TValue(_Cols.Tipo_Nombre))
            Q.SetValue("Factura_Tipo_Local", New TValue(_Cols.Es_Local))
            Q.SetValue("Factura_Tipo_Fec_Actualizacion", New TValue(Now))

            Q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Q.Where(New TField("Factura_Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Tipo_id))

            If Q.Execute Then
                Modify = True
            Else
                Save_Msg(Me, Q.MSG_Error, "Update")
                _MsgError = Q.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function
    ''' <summary>
    ''' Both key parts are required, so exactly the one type of that company is targeted rather than
    ''' every company's type with the same id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Q As New TDelete(_Transaccion.Conexion)
            Q.Table = "Factura_Tipo"
            Q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Q.Where(New TField("Factura_Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Tipo_id))
            If Q.Execute Then
                Remove = True
            Else
                Save_Msg(Me, Q.MSG_Error, "Remove")
                _MsgError = Q.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

#Region "List&Find"
    ''' <summary>
    ''' Loads a single record by its full key into _Data and Col; on a miss it sets _Eof and the
    ''' message "No hay datos" and re-initializes Col, so the key values the caller set there are
    ''' cleared.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_id"))
            Q.Selected(New TField("A", "Factura_Tipo_id"))
            Q.Selected(New TField("A", "Factura_Tipo_Nombre"))
            Q.Selected(New TField("A", "Factura_Tipo_Local"))
            Q.From(New TFrom("Factura_Tipo", "A", True))

            Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Q.Where(New TField("A", "Factura_Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Tipo_id))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    ' Clear must run before the add so the new result is table 0, which is the
                    ' only table Record_Load reads.
                    Clear()
                    _Data.Tables.Add(Q.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the columns Id, Nombre and Tipo for one company and leaves Col initialized;
    ''' zero matching rows still returns True, with _Eof set.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            ' Builds a CASE output named Tipo over the local flag, labelling the value 1 as LOCAL
            ' and using EXTRANJERO as the other value, so a row with 0 shows EXTRANJERO.
            Dim its As New TCase(New TField("A", "Factura_Tipo_Local"), New TValue("EXTRANJERO"), "Tipo")
            its.AddWhen(New TValue(1), New TValue("LOCAL"))

            Dim Q As New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "Factura_Tipo_id", "Id"))
            Q.Selected(New TField("A", "Factura_Tipo_Nombre", "Nombre"))
            Q.Selected(its)
            Q.From(New TFrom("Factura_Tipo", "A", True))

            Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.Filtrar_x_Tipo = True Then
                Q.Where(New TField("A", "Factura_Tipo_Local"), OperadoresFiltros.Igual, New TValue(Param.Factura_Tipo_Local))
            End If

            ' TipoFiltro adds at most one extra condition, an exact id or a Parecido match on the
            ' name; any other value lists every type of the company.
            If Param.TipoFiltro = TParam.Id Then
                Q.Where(New TField("A", "Factura_Tipo_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Q.Where(New TField("A", "Factura_Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Param.Filtrar_x_Tipo = True Then
                Q.Where(New TField("A", "Factura_Tipo_Local"), OperadoresFiltros.Igual, New TValue(Param.Factura_Tipo_Local))
            End If

            If Q.Open Then
                ' _Eof becomes True only when no row came back, e.g. RowCount 0 gives True and 3
                ' gives False.
                _Eof = Q.RowCount <= 0 : Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                List = True
            Else
                Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                List = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Unlike List, Tipo here carries the raw Factura_Tipo_Local value, not the LOCAL/EXTRANJERO
    ''' text. No rows gives an empty list; a failed query or an exception gives Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegFacturaTipo)
        Try
            Dim K As New List(Of TRegFacturaTipo)

            Dim Q As New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "Factura_Tipo_Local", "Tipo"))
            Q.Selected(New TField("A", "Factura_Tipo_id", "Id"))
            Q.Selected(New TField("A", "Factura_Tipo_Nombre", "Nombre"))
            Q.From(New TFrom("Factura_Tipo", "A", True))

            Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Id Then
                Q.Where(New TField("A", "Factura_Tipo_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Q.Where(New TField("A", "Factura_Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Param.Filtrar_x_Tipo = True Then
                Q.Where(New TField("A", "Factura_Tipo_Local"), OperadoresFiltros.Igual, New TValue(Param.Factura_Tipo_Local))
            End If

            If Q.Open Then
                If Q.RowCount > 0 Then
                    ' Each row is read through the aliases chosen above, so renaming an alias in
                    ' Selected must be matched here.
                    K = (From A In Q.Data.Rows().Cast(Of Object)() Select New TRegFacturaTipo With {.Factura_Tipo_id = A("Id"), .Tipo_Nombre = A("Nombre"), .Es_Local = A("Tipo")}).ToList
                End If
            Else
                K = Nothing
            End If

            Lista = K
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of the first table, so callers must first make sure at least one
    ''' row is present, as ListKey does.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Resets every field first, so any field not read from the row keeps its initial value
        ' rather than data from an earlier record.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Factura_Tipo_id = .Item("Factura_Tipo_id")
            _Cols.Tipo_Nombre = .Item("Factura_Tipo_Nombre")
            _Cols.Es_Local = .Item("Factura_Tipo_Local")
        End With
    End Sub

#End Region

#Region "Funciones Auxiliares"

    ''' <summary>
    ''' Numbers are counted per company: highest Factura_Tipo_id for Emp_id plus one. For example,
    ''' ids 1, 2 and 5 give 6. A company with no rows gets 1; a failed query throws its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Q As New TQuery(_Transaccion.Conexion)
        Q.Selected(New TMax(New TField("A", "Factura_Tipo_id"), "Maximo"))
        Q.From(New TFrom("Factura_Tipo", "A", True))

        Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

        If Q.Open Then
            ' MAX over zero rows still returns one row whose value is NULL, so the check is on
            ' DBNull rather than on the row count.
            If IsDBNull(Q.Data.Rows(0).Item("Maximo")) = True Then
                Return 1
            Else
                Return Q.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throwing instead of returning a number lets Insert's Catch record the query error
            ' and stop before any INSERT runs.
            Throw New Exception(Q.MSG_Error)
        End If
    End Function
#End Region

End Class
