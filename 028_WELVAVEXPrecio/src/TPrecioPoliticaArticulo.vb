' Reads and writes rows of the Precio_Politica_X_Articulo table, which ties a company's price
' policy to articles with an amount to apply. It builds its statements with the
' WELVAVEX.AccesoTablas builders on the inherited transaction connection. Callers fill the Col
' record first: Insert, Modify, Remove and ListKey take their keys and values from it, and ListKey
' refills it from the row it finds. List instead loads a joined result with article names into the
' inherited data set and leaves Col reset. On failure each public method logs the message, stores
' it in _MsgError and returns False rather than throwing, so callers must check the result.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TPrecioPoliticaArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record. It is the input for every write and key lookup, and Record_Load writes into
    ''' it. Replacing it through Col changes what the next call acts on.
    ''' </summary>
    Private _Cols As TRegPrecioPoliticaArticulo

    ''' <summary>
    ''' The connection goes to the base class, and _Cols starts as a new, empty record.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPrecioPoliticaArticulo
    End Sub

    Public Property Col() As TRegPrecioPoliticaArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioPoliticaArticulo)
            _Cols = Value
        End Set
    End Property

#Region "Metodos Generador"

    ''' <summary>
    ''' Inserts the current record as one new row. The modification date comes from the local clock
    ''' (Now) at insert time, not from _Cols.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            With New TInsert(_Transaccion.Conexion)
                .Table = "Precio_Politica_X_Articulo"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Politica_Id", New TValue(_Cols.Politica_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Politica_Articulo_Monto_Aplicar", New TValue(_Cols.Politica_Articulo_Monto_Aplicar))
                .Into("Politica_Articulo_Fecha_Modificacion", New TValue(Now))
                If .Execute Then
                    Return True
                End If
                ' Execute returned False without throwing, so the builder's own error text is
                ' logged under the name Insert and kept for the caller.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches the row by company, policy and article, then writes Articulo_Id back with the same
    ''' value it was matched on. The amount and date columns are not in the SET list.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            With New TUpdate(_Transaccion.Conexion)
                .Table = "Precio_Politica_X_Articulo"
                .SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                If .Execute Then
                    Return True
                End If
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Update")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The filter uses only company and policy, so one call deletes every article row of that
    ''' policy in that company, whatever Articulo_Id holds.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            With New TDelete(_Transaccion.Conexion)
                .Table = "Precio_Politica_X_Articulo"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))
                If .Execute Then
                    Return True
                End If
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the row for the full key held in _Cols. If a row is found, it fills _Cols through
    ''' Record_Load and returns True. If none is found, it returns False with _Eof set.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Politica_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .From(New TFrom("Precio_Politica_X_Articulo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Politica_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Politica_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the result is added because Record_Load reads
                        ' Tables(0), Rows(0).
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' A missing row is not logged. Only the message text is set, and the
                        ' record is reset so stale key values do not linger.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                End If
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param.Empresa and Param.Id pick the company and policy. Each matching article comes back
    ''' with its name from Articulo_Info, under the column names Emp_Id, Politica_Id, ID, Nombre and
    ''' Monto.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                .Selected(New TField("A", "Politica_Id", "Politica_Id"))
                .Selected(New TField("A", "Articulo_Id", "ID"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .Selected(New TField("A", "Politica_Articulo_Monto_Aplicar", "Monto"))
                .From(New TFrom("Precio_Politica_X_Articulo", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))
                ' These two conditions join A to B, so an article row with no Articulo_Info row of
                ' the same company is left out of the result.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

                ' Agregado de filtro
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Politica_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If .Open Then
                    ' An empty result still returns True, and callers tell it apart through _Eof.
                    ' _Cols is reset rather than loaded, so List leaves no current record.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                End If
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the key of the first row of the first table into _Cols. It needs a non-empty
    ''' Tables(0), which ListKey ensures before calling. ListKey does not select the amount, so it
    ''' keeps the value Initialize gave it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim row As DataRow
        _Cols.Initialize()
        row = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(row.Item("Emp_Id"))
        _Cols.Politica_Id = CLng(row.Item("Politica_Id"))
        _Cols.Articulo_Id = CStr(row.Item("Articulo_Id"))
        row = Nothing
    End Sub

    ''' <summary>
    ''' Gives the next Politica_Id for the company in _Cols: the highest existing one plus one, so a
    ''' maximum of 7 gives 8. With no rows, MAX yields DBNull and the result is 1; a failed Open
    ''' also gives 1. Unlike the public methods it has no Try, so an exception reaches the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64
        With New TQuery(_Transaccion.Conexion)
            .Selected(New TMax(New TField("A", "Politica_Id"), "Maximo"))
            .From(New TFrom("Precio_Politica_X_Articulo", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Return 1
            End If
        End With
    End Function

#End Region


End Class
