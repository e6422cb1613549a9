' Reads and writes rows of the table Sucursal_DashBoard_Detalle through the query-builder types,
' using state inherited from TManagerTable (_Transaccion, _Data, _Eof, _MsgError). _Cols holds the
' current record: ListKey looks up a row by its Id and Record_Load copies that row's key back into
' it, Remove deletes by that Id, and Insert gives it a new one. List loads one dashboard's details
' into _Data, while Lista returns them as typed objects. Each public operation catches exceptions,
' logs them through Save_Msg, stores the message in _MsgError and signals failure with False or
' Nothing rather than rethrowing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Public Class TSucursalDashBoardDetalle
    Inherits TManagerTable

    ''' <summary>
    ''' Buffer for the current record; the Col setter can replace it wholesale, so callers may hand
    ''' in a filled record before calling Insert, Remove or ListKey.
    ''' </summary>
    Private _Cols As New TRegSucursalDashBoardDetalle

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overloads Property Col() As TRegSucursalDashBoardDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSucursalDashBoardDetalle)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Gen As New TInsert(_Transaccion.Conexion)
            _Cols.Id = GetNext_Identity()
            Gen.Table = "Sucursal_DashBoard_Detalle"
            If Gen.Execute() Then
                Dim cmdGeneric As New TQuery(_Transaccion.Conexion)
                ' Querying @@identity on the same connection as the insert returns the identity
                ' generated by that session's last insert.
                cmdGeneric.Selected(New TField("@@identity"))
                If cmdGeneric.Open() Then
                    ' The scalar result is the only cell, at row 0, column 0.
                    _Cols.Id = cmdGeneric.Data.Rows(0).Item(0)
                End If
            Else
                ' Turning the builder's error into an exception routes it through the shared
                ' Catch, which logs it and fills _MsgError.
                Throw New Exception(Gen.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Gen As New TUpdate(_Transaccion.Conexion)
            Gen.Table = "Sucursal_DashBoard_Detalle"
            If Not Gen.Execute() Then
                Throw New Exception(Gen.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Gen As New TDelete(_Transaccion.Conexion)
            Gen.Table = "Sucursal_DashBoard_Detalle"
            ' Only the row whose Detalle_Id equals _Cols.Id is targeted.
            Gen.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Not Gen.Execute() Then
                Throw New Exception(Gen.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifies that _Cols.Id exists; on a hit it loads the row into _Data, and on a miss it sets
    ''' _Eof and resets _Cols, so the Id that was searched for is lost.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim cmdGeneric As New TQuery(_Transaccion.Conexion)

            cmdGeneric.Selected(New TField("A", "Detalle_Id"))
            cmdGeneric.From(New TFrom("Sucursal_DashBoard_Detalle", "A", True))

            cmdGeneric.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If cmdGeneric.Open Then
                If cmdGeneric.RowCount > 0 Then
                    _Eof = False
                    ' Clearing before adding makes the new result Tables(0), which is the table
                    ' Record_Load reads.
                    Me.Clear()
                    _Data.Tables.Add(cmdGeneric.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, cmdGeneric.MSG_Error, "ListKey")
                _MsgError = cmdGeneric.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on Param.Id as a DashBoard_Id. An empty result still returns True with _Eof set, so
    ''' callers must check Eof rather than the return value; _Cols is reset, leaving no record
    ''' selected.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim cmdGeneric As New TQuery(_Transaccion.Conexion)

            cmdGeneric.Selected(New TField("A", "Detalle_Id", "Id"))
            cmdGeneric.Selected(New TField("A", "DashBoard_Id", "DashBoard_Id"))
            cmdGeneric.Selected(New TField("A", "Detalle_Descripcion", "Descripcion"))
            cmdGeneric.Selected(New TField("A", "Detalle_Fecha", "Fecha"))


            cmdGeneric.From(New TFrom("Sucursal_DashBoard_Detalle", "A", True))
            cmdGeneric.Where(New TField("DashBoard_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ' Sorting uses the table column Detalle_Id, not the alias Id from the select list.
            cmdGeneric.OrdenBy("A", "Detalle_Id", TipoOrden.Ascendente)
            If cmdGeneric.Open Then
                ' For example, 0 rows gives _Eof = True while the function still returns True.
                _Eof = cmdGeneric.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(cmdGeneric.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, cmdGeneric.MSG_Error, "List")
                _MsgError = cmdGeneric.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rows come back in database order, since no ordering is applied. Rows are read by the select
    ''' aliases (Id, Descripcion and so on), not by column names. An empty result throws "No hay
    ''' Datos" and returns Nothing, like any failure, so only _MsgError tells the two apart.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSucursalDashBoardDetalle)
        Dim List As New List(Of TRegSucursalDashBoardDetalle)
        Try
            Dim cmdGeneric As New TQuery(_Transaccion.Conexion)

            cmdGeneric.Selected(New TField("A", "Detalle_Id", "Id"))
            cmdGeneric.Selected(New TField("A", "DashBoard_Id", "DashBoard_Id"))
            cmdGeneric.Selected(New TField("A", "Detalle_Descripcion", "Descripcion"))
            cmdGeneric.Selected(New TField("A", "Detalle_Cantidad", "Cantidad"))
            cmdGeneric.Selected(New TField("A", "Detalle_Fecha", "Fecha"))

            cmdGeneric.From(New TFrom("Sucursal_DashBoard_Detalle", "A", True))
            cmdGeneric.Where(New TField("DashBoard_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            If cmdGeneric.Open Then
                If cmdGeneric.RowCount > 0 Then
                    ' If any row has a NULL in a mapped column, CType throws, and the whole call
                    ' returns Nothing.
                    List = (From Fila In cmdGeneric.Data.Rows
                            Select New TRegSucursalDashBoardDetalle With
                                            {
                                            .Id = CType(Fila("Id"), Integer),
                                            .DashBoard_Id = CType(Fila("DashBoard_Id"), Integer),
                                            .Descripcion = CType(Fila("Descripcion"), String),
                                            .Fecha = CType(Fila("Fecha"), DateTime),
                                            .Cantidad = CType(Fila("Cantidad"), Integer)}).ToList
                Else
                    Throw New Exception("No hay Datos")
                End If
            Else
                Throw New Exception(cmdGeneric.MSG_Error)
            End If
            Return List
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Precondition: _Data holds at least one table with one row, which ListKey guarantees by
        ' checking RowCount > 0 first.
        Dim r As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Id = CType(r("Detalle_Id"), Integer)
        r = Nothing
    End Sub

    ''' <summary>
    ''' Computes MAX(Detalle_Id)+1: with a max of 41 it returns 42, while an empty table (NULL max)
    ''' or a query that fails to open returns 1. It has no Try block, so exceptions propagate to
    ''' Insert's Catch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim cmdGeneric As New TQuery(_Transaccion.Conexion)
        cmdGeneric.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        cmdGeneric.From(New TFrom("Sucursal_DashBoard_Detalle", "A", True))
        If cmdGeneric.Open() Then
            If IsDBNull(cmdGeneric.Data.Rows(0).Item("Maximo")) Then
                Return 1

            Else
                Return cmdGeneric.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Return 1
        End If
    End Function

End Class
