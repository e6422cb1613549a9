' Reads and writes the Sucursal_Meta table, which holds a goal amount, working days, Porc_Merma
' and an average ticket amount for each company, branch and period. Callers fill Col with the key
' and values, then call Insert, Modify, Remove or Remove_Sucursal. ListKey reads one row back into
' Col through Record_Load, while List, Listar_X_Periodo and Lista return sets of rows. Every query
' runs on the connection of the inherited _Transaccion. On failure each query method logs through
' Save_Msg and leaves the text in _MsgError, so no exception escapes to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TSucursalMeta : Inherits TManagerTable

    ''' <summary>
    ''' Holds the current record. The write methods read their key and values from it, and
    ''' Record_Load fills it. ListKey on no match and List both reset it with Initialize.
    ''' </summary>
    Private _Cols As TRegSucursalMeta

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegSucursalMeta
    End Sub

    ''' <summary>
    ''' Setting Col replaces the record object itself, so later calls read from the new object and
    ''' Record_Load writes into it.
    ''' </summary>
    Public Property Col As TRegSucursalMeta
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSucursalMeta)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one row built from Col. The update timestamp is taken from Now at insert time, not from
    ''' Col.Fecha_Actualizacion.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim q As New TInsert(_Transaccion.Conexion)
            q.Table = "Sucursal_Meta"
            q.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            q.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            q.Into("Periodo", New TValue(_Cols.Periodo))
            q.Into("Meta_Monto", New TValue(_Cols.Monto))
            q.Into("Meta_Dias_Habiles", New TValue(_Cols.Dias_Habiles))
            q.Into("Porc_Merma", New TValue(_Cols.Porc_Merma))
            q.Into("Monto_Ticket_Promedio", New TValue(_Cols.Monto_Ticket_Promedio))
            q.Into("Meta_Fecha_Actualizacion", New TValue(Now))

            ' Returns True only when Execute reports success. Otherwise the query's own message is
            ' both logged and kept in _MsgError.
            If q.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Insert")
                _MsgError = q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Updates the row matched on Emp_Id, Suc_Id and Periodo. Only Meta_Monto, Meta_Dias_Habiles
    ''' and the timestamp are written, so Porc_Merma and Monto_Ticket_Promedio keep their stored
    ''' values. The timestamp comes from Col, unlike Insert, which uses Now.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim q As New TUpdate(_Transaccion.Conexion)
            q.Table = "Sucursal_Meta"
            q.SetValue("Meta_Monto", New TValue(_Cols.Monto))
            q.SetValue("Meta_Dias_Habiles", New TValue(_Cols.Dias_Habiles))
            q.SetValue("Meta_Fecha_Actualizacion", New TValue(_Cols.Fecha_Actualizacion))
            q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            q.Where(New TField("Periodo"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo))
            If q.Execute() Then
                Return True
            Else
                ' The log label here is "Update", not the method name.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Update")
                _MsgError = q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Filters on Emp_Id and Periodo only, so it deletes the goals of every branch of that company
    ''' for that period. Remove_Sucursal adds Suc_Id to delete a single branch.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim q As New TDelete(_Transaccion.Conexion)
            q.Table = "Sucursal_Meta"
            q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("Periodo"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo))
            If q.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Remove")
                _MsgError = q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by the full key held in Col. It returns False both when the query fails and
    ''' when nothing matches. Only the no-match case sets _Eof to True and resets Col; a failed
    ''' query leaves both unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("A", "Suc_Id"))
            q.Selected(New TField("A", "Periodo"))
            q.Selected(New TField("A", "Meta_Monto"))
            q.Selected(New TField("A", "Meta_Dias_Habiles"))
            q.Selected(New TField("A", "Porc_Merma"))
            q.Selected(New TField("A", "Monto_Ticket_Promedio"))
            q.Selected(New TField("A", "Meta_Fecha_Actualizacion"))
            q.From(New TFrom("Sucursal_Meta", "A", True))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            q.Where(New TField("A", "Periodo"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo))
            If q.Open() Then
                If q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added because Record_Load reads
                    ' _Data.Tables(0).
                    Me.Clear()
                    _Data.Tables.Add(q.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "ListKey")
                _MsgError = q.MSG_Error
                Return False

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every goal of Param.Empresa, across all branches and periods, into _Data. An empty
    ''' result still returns True, with _Eof set to True. It selects neither Porc_Merma nor
    ''' Monto_Ticket_Promedio, so its rows cannot go through Record_Load.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("A", "Suc_Id"))
            q.Selected(New TField("A", "Periodo"))
            q.Selected(New TField("A", "Meta_Monto"))
            q.Selected(New TField("A", "Meta_Dias_Habiles"))
            q.Selected(New TField("A", "Meta_Fecha_Actualizacion"))
            q.From(New TFrom("Sucursal_Meta", "A", True))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If q.Open() Then
                _Eof = q.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(q.Data)
                _MsgError = ""
                ' _Cols is cleared after loading; the filter comes from Param, not from Col.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "List")
                _MsgError = q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row identified by the full key in Col. Failures are logged under the
    ''' label "Remove", the same as Remove.
    ''' </summary>
    Public Function Remove_Sucursal() As Boolean
        Try
            Dim q As New TDelete(_Transaccion.Conexion)
            q.Table = "Sucursal_Meta"
            q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("Periodo"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo))
            q.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If q.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Remove")
                _MsgError = q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataTable with one row per branch of pEmpresa that has a goal for pPeriodo.
    ''' Columns are renamed to ID, Nombre, Monto, Merma, Monto_Ticket_Promedio and Dias_Habiles.
    ''' Returns Nothing on failure, and neither Col nor _Data is touched.
    ''' </summary>
    Public Function Listar_X_Periodo(ByVal pEmpresa As Integer, ByVal pPeriodo As String) As DataTable
        Try

            ' Because the join is inner, a branch with no Sucursal_Meta row for pPeriodo does not
            ' appear in the result. Branch and goal rows are paired on both Emp_Id and Suc_Id.
            Dim tMeta As New TJoin(TTipoJoin.Inner, "Sucursal_Meta", "M", True)
            tMeta.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            tMeta.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("M", "Suc_Id"))
            tMeta.Where(New TField("M", "Periodo"), OperadoresFiltros.Igual, New TValue(pPeriodo))

            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("S", "Suc_Id", "ID"))
            q.Selected(New TField("S", "Suc_Nombre", "Nombre"))
            ' TIsNull substitutes a default when the stored value is null. For example, a goal row
            ' whose Meta_Monto is null reports Monto 0.
            q.Selected(New TIsNull(New TField("M", "Meta_Monto"), New TValue(0), "Monto"))
            q.Selected(New TIsNull(New TField("M", "Porc_Merma"), New TValue(0), "Merma"))
            q.Selected(New TIsNull(New TField("M", "Monto_Ticket_Promedio"), New TValue(0), "Monto_Ticket_Promedio"))

            ' Working days default to 30 rather than 0, so a goal row with Meta_Dias_Habiles null
            ' reports Dias_Habiles 30.
            q.Selected(New TIsNull(New TField("M", "Meta_Dias_Habiles"), New TValue(30), "Dias_Habiles"))

            q.From(New TFrom("Sucursal", "S", True))
            q.From(tMeta)
            q.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

            If q.Open Then
                _MsgError = ""
                Return q.Data
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Listar_X_Periodo")
                _MsgError = q.MSG_Error
                Return Nothing
            End If


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Listar_X_Periodo")
            _MsgError = ex.Message
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns one company's goals for pPeriodo as TRegSucursalMeta objects instead of loading them
    ''' into _Data, so Col and _Eof are untouched. It returns an empty list when nothing matches and
    ''' Nothing on failure.
    ''' </summary>
    Public Function Lista(ByVal pEmpresa As Integer, ByVal pPeriodo As String) As List(Of TRegSucursalMeta)
        Try
            Dim oLista As New List(Of TRegSucursalMeta)
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Periodo"))
            q.Selected(New TField("A", "Suc_Id"))
            q.Selected(New TField("A", "Meta_Monto"))
            q.Selected(New TField("A", "Meta_Dias_Habiles"))
            q.Selected(New TField("A", "Porc_Merma"))
            q.Selected(New TField("A", "Monto_Ticket_Promedio"))
            q.Selected(New TField("A", "Meta_Fecha_Actualizacion"))
            q.From(New TFrom("Sucursal_Meta", "A", True))
            q.Where(New TField("A", "Periodo"), OperadoresFiltros.Igual, New TValue(pPeriodo))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

            If q.Open() Then
                ' Each DataRow becomes one new record. Columns with the Meta_ prefix map to the
                ' shorter property names, for example Meta_Monto to Monto.
                oLista = (From A In q.Data.Rows
                         Select New TRegSucursalMeta With {.Periodo = A("Periodo"), _
                                                        .Suc_Id = A("Suc_Id"), _
                                                        .Monto = A("Meta_Monto"), _
                                                        .Dias_Habiles = A("Meta_Dias_Habiles"), _
                                                        .Porc_Merma = A("Porc_Merma"), _
                                                        .Monto_Ticket_Promedio = A("Monto_Ticket_Promedio"), _
                                                        .Fecha_Actualizacion = A("Meta_Fecha_Actualizacion")
                                                        }).ToList()
            Else
                ' Throwing here sends a failed Open into the Catch, which logs it and returns
                ' Nothing, the same path as any other exception.
                Throw New Exception(q.MSG_Error)

            End If

            Return oLista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing

        End Try
    End Function

    Private Function Guardar_X_Periodo(ByVal pEmpresa As Integer, ByVal pPeriodo As String, ByVal pData As DataTable) As String

        Return ""
    End Function

    ''' <summary>
    ''' ListKey calls this only after checking RowCount &gt; 0, so Rows(0) exists when it runs from
    ''' there.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' This reads only the first row, with the columns ListKey selects.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Periodo = .Item("Periodo")
            _Cols.Monto = .Item("Meta_Monto")
            _Cols.Dias_Habiles = .Item("Meta_Dias_Habiles")
            _Cols.Porc_Merma = .Item("Porc_Merma")
            _Cols.Monto_Ticket_Promedio = .Item("Monto_Ticket_Promedio")
            _Cols.Fecha_Actualizacion = .Item("Meta_Fecha_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 0. Insert never calls it and writes all three key columns from Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function


End Class
