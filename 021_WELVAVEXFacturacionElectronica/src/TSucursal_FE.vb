' Reads and maintains rows of the Sucursal table. ListKey loads one row by Col.Id into Data and
' Col. Insert and Modify write Col's fields after checking that no other branch of the same
' IdEmisor already uses NoSucursalOrigen or NoSucursalHacienda. Remove deletes by Id, and Lista
' returns matching rows as TRegSucursalFE objects. Col is the shared state: callers fill it before
' Insert, Modify or Remove, and ListKey and Insert write back into it. Each database method
' catches its own exceptions, logs them through MENSAJES.Metodos.Save_Msg, keeps the text in
' MSG_Error and reports failure as False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TSucursal_FE
    ''' <summary>
    ''' The record behind Col. It is the input of Insert, Modify and Remove, and it is refilled by
    ''' ListKey and Insert.
    ''' </summary>
    Private _Cols As TRegSucursalFE
    ''' <summary>
    ''' Holds the result of ListKey. Record_Load reads only the first row of its first table.
    ''' </summary>
    Protected _Data As New DataSet
    Protected _Conexion As Acceso_Generico
    Protected _MsgError As String
    Protected _Emp_id As Integer
    Protected _Suc_id As Integer
    Protected _Caja_id As Integer
    Protected _Bodega_id As Integer
    Private _TransaccionLDCOM As TTransaction
    Private _NumFactura As Long = 0
    Public Property Data() As DataSet
        Get
            Data = _Data
        End Get
        Set(ByVal value As DataSet)
            _Data = value
        End Set
    End Property
    ''' <summary>
    ''' Text of the last failure. Failures set it, but successful calls do not clear it, so read it
    ''' only after a method returns False or Nothing.
    ''' </summary>
    Public ReadOnly Property MSG_Error() As String
        Get
            MSG_Error = _MsgError
        End Get
    End Property
    Public Property Col() As TRegSucursalFE
        Get
            Col = _Cols
        End Get
        Set(ByVal value As TRegSucursalFE)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Every Sucursal query in this class runs on pConexion. Col starts as a fresh TRegSucursalFE
    ''' and the error text starts empty.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, ByVal pConexionLDCOM As Acceso_Generico)
        Me._Conexion = pConexion
        _TransaccionLDCOM = New TTransaction(pConexionLDCOM)
        Me._Cols = New TRegSucursalFE
        Me._MsgError = ""
    End Sub
    ''' <summary>
    ''' Loads the branch whose IdSucursal equals Col.Id. It returns True and fills Data and Col when
    ''' a row exists. It returns False when there is no row or the query fails.
    ''' </summary>
    Public Function ListKey() As Boolean
        Try
            Dim SQL_Str As New TQuery(_Conexion)
            SQL_Str.Selected(New TField("A", "IdSucursal"))
            SQL_Str.Selected(New TField("A", "IdEmisor"))
            SQL_Str.Selected(New TField("A", "IdOrigen"))
            SQL_Str.Selected(New TField("A", "NoSucursalOrigen"))
            SQL_Str.Selected(New TField("A", "Descripcion"))
            SQL_Str.Selected(New TField("A", "NoSucursalHacienda"))
            SQL_Str.From(New TFrom("Sucursal", "A", True))
            SQL_Str.Where(New TField("IdSucursal"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If SQL_Str.Open Then
                If SQL_Str.RowCount > 0 Then
                    ' Clearing the tables first makes this result Tables(0), which is the table
                    ' Record_Load reads.
                    _Data.Tables.Clear()
                    _Data.Tables.Add(SQL_Str.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _MsgError = "No hay datos"
                    ' With no match, Col is reset so it does not keep a previous branch's values.
                    ' The Id that was searched for is lost as well.
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL_Str.MSG_Error, "ListKey")
                _MsgError = SQL_Str.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function
    ''' <summary>
    ''' Adds Col as a new branch. Two uniqueness checks run first, and each check aborts with an
    ''' exception that names the branch already holding the value.
    ''' </summary>
    Public Function Insert() As Boolean
        Try
            Dim SQL_1 As New TQuery(_Conexion)
            SQL_1.Selected(New TField("A", "Descripcion"))
            SQL_1.From(New TFrom("Sucursal", "A", True))
            ' Uniqueness is per emisor. For example, NoSucursalOrigen 3 under IdEmisor 1 conflicts
            ' with another branch of emisor 1 that uses 3, but not with a branch of emisor 2 that
            ' uses 3.
            SQL_1.Where(New TField("A", "IdEmisor"), OperadoresFiltros.Igual, New TValue(_Cols.Emisor))
            SQL_1.Where(New TField("A", "NoSucursalOrigen"), OperadoresFiltros.Igual, New TValue(_Cols.NumSucursalOrigen))
            If SQL_1.Open Then
                If SQL_1.RowCount > 0 Then
                    Throw New Exception("El valor ingresado para la sucursal origen ya esta asignado para la sucursal " & SQL_1.Data.Rows(0)("Descripcion"))
                End If
            End If
            Dim SQL_2 As New TQuery(_Conexion)
            SQL_2.Selected(New TField("A", "Descripcion"))
            SQL_2.From(New TFrom("Sucursal", "A", True))
            SQL_2.Where(New TField("A", "IdEmisor"), OperadoresFiltros.Igual, New TValue(_Cols.Emisor))
            SQL_2.Where(New TField("A", "NoSucursalHacienda"), OperadoresFiltros.Igual, New TValue(_Cols.NumSucursalHacienda))
            If SQL_2.Open Then
                If SQL_2.RowCount > 0 Then
                    Throw New Exception("El valor ingresado para la sucursal hacienda ya esta asignado para la sucursal " & SQL_2.Data.Rows(0)("Descripcion"))
                End If
            End If
            Dim SQL_Str As New TInsert(_Conexion)
            SQL_Str.Table = "Sucursal"
            SQL_Str.Into("Descripcion", New TValue(_Cols.Descripcion))
            SQL_Str.Into("IdEmisor", New TValue(_Cols.Emisor))
            SQL_Str.Into("IdOrigen", New TValue(_Cols.Origen))
            SQL_Str.Into("NoSucursalOrigen", New TValue(_Cols.NumSucursalOrigen))
            SQL_Str.Into("NoSucursalHacienda", New TValue(_Cols.NumSucursalHacienda))
            ' Passed as a TField rather than a TValue, so the server's current time is written
            ' instead of a client-side value.
            SQL_Str.Into("Fec_Actualizacion", New TField("GETDATE()"))
            If Not SQL_Str.Execute Then
                Throw New Exception(SQL_Str.MSG_Error)
            End If
            Dim SQL_3 As New TQuery(_Conexion)
            ' Reads the identity value produced by the preceding insert and stores it in Col.Id.
            ' Id changes only if this query opens and returns a row.
            SQL_3.Selected(New TField("@@identity"))
            If SQL_3.Open Then
                _Cols.Id = SQL_3.Data.Rows(0).Item(0)
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every editable column of the branch identified by Col.Id. It runs the same two
    ''' uniqueness checks as Insert, but leaves out the row being edited.
    ''' </summary>
    Public Function Modify() As Boolean
        Try
            Dim SQL_1 As New TQuery(_Conexion)
            SQL_1.Selected(New TField("A", "Descripcion"))
            SQL_1.From(New TFrom("Sucursal", "A", True))
            ' Excluding Col.Id lets a branch keep its own numbers. For example, editing Id 5 with
            ' NoSucursalOrigen 3 passes if only Id 5 has 3, and fails if Id 7 of the same emisor
            ' also has 3.
            SQL_1.Where(New TField("A", "IdSucursal"), OperadoresFiltros.Diferente, New TValue(_Cols.Id))
            SQL_1.Where(New TField("A", "IdEmisor"), OperadoresFiltros.Igual, New TValue(_Cols.Emisor))
            SQL_1.Where(New TField("A", "NoSucursalOrigen"), OperadoresFiltros.Igual, New TValue(_Cols.NumSucursalOrigen))
            If SQL_1.Open Then
                If SQL_1.RowCount > 0 Then
                    Throw New Exception("El valor ingresado para la sucursal origen ya esta asignado para la sucursal " & SQL_1.Data.Rows(0)("Descripcion"))
                End If
            End If
            Dim SQL_2 As New TQuery(_Conexion)
            SQL_2.Selected(New TField("A", "Descripcion"))
            SQL_2.From(New TFrom("Sucursal", "A", True))
            SQL_2.Where(New TField("A", "IdSucursal"), OperadoresFiltros.Diferente, New TValue(_Cols.Id))
            SQL_2.Where(New TField("A", "IdEmisor"), OperadoresFiltros.Igual, New TValue(_Cols.Emisor))
            SQL_2.Where(New TField("A", "NoSucursalHacienda"), OperadoresFiltros.Igual, New TValue(_Cols.NumSucursalHacienda))
            If SQL_2.Open Then
                If SQL_2.RowCount > 0 Then
                    Throw New Exception("El valor ingresado para la sucursal hacienda ya esta asignado para la sucursal " & SQL_2.Data.Rows(0)("Descripcion"))
                End If
            End If

            Dim SQL_Str As New TUpdate(_Conexion)
            SQL_Str.Table = "Sucursal"
            SQL_Str.SetValue("Descripcion", New TValue(_Cols.Descripcion))
            SQL_Str.SetValue("IdEmisor", New TValue(_Cols.Emisor))
            SQL_Str.SetValue("IdOrigen", New TValue(_Cols.Origen))
            SQL_Str.SetValue("NoSucursalOrigen", New TValue(_Cols.NumSucursalOrigen))
            SQL_Str.SetValue("NoSucursalHacienda", New TValue(_Cols.NumSucursalHacienda))
            SQL_Str.SetValue("Fec_Actualizacion", New TField("GETDATE()"))
            SQL_Str.Where(New TField("IdSucursal"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Not SQL_Str.Execute Then
                Throw New Exception(SQL_Str.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the row with IdSucursal equal to Col.Id. Col keeps its values afterwards.
    ''' </summary>
    Public Function Remove() As Boolean
        Try
            Dim SQL_Str As New TDelete(_Conexion)
            SQL_Str.Table = "Sucursal"
            SQL_Str.Where(New TField("IdSucursal"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Not SQL_Str.Execute Then
                Throw New Exception(SQL_Str.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns every branch whose Descripcion matches Param.Nombre under the Parecido operator,
    ''' ordered by IdSucursal ascending. It returns an empty list when nothing matches and Nothing
    ''' when the query fails.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSucursalFE)
        Try
            Dim SQL_Str As New TQuery(_Conexion)
            SQL_Str.Selected(New TField("A", "IdSucursal"))
            SQL_Str.Selected(New TField("A", "IdEmisor"))
            SQL_Str.Selected(New TField("A", "IdOrigen"))
            SQL_Str.Selected(New TField("A", "NoSucursalOrigen"))
            SQL_Str.Selected(New TField("A", "Descripcion"))
            SQL_Str.Selected(New TField("A", "NoSucursalHacienda"))
            SQL_Str.From(New TFrom("Sucursal", "A", True))
            SQL_Str.Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            SQL_Str.OrdenBy(New TField("A", "IdSucursal"), TipoOrden.Ascendente)
            If SQL_Str.Open Then
                ' Each DataRow is cast to Object and indexed late-bound by column name, then
                ' copied into a new TRegSucursalFE, so the list does not depend on the query's
                ' DataTable.
                Dim Data = SQL_Str.Data.Rows.Cast(Of Object).[Select](Function(A) New TRegSucursalFE With {.Id = A("IdSucursal"), .Emisor = A("IdEmisor"), .Origen = A("IdOrigen"), .NumSucursalOrigen = A("NoSucursalOrigen"), .NumSucursalHacienda = A("NoSucursalHacienda"), .Descripcion = A("Descripcion")}).ToList
                Return Data
            Else
                Throw New Exception(SQL_Str.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of Data's first table into Col after resetting it. The caller must
    ''' ensure at least one row exists, as ListKey does by checking RowCount first.
    ''' </summary>
    Protected Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("IdSucursal")
            _Cols.Emisor = .Item("IdEmisor")
            _Cols.Origen = .Item("IdOrigen")
            _Cols.NumSucursalOrigen = .Item("NoSucursalOrigen")
            _Cols.Descripcion = .Item("Descripcion")
            _Cols.NumSucursalHacienda = .Item("NoSucursalHacienda")
        End With
    End Sub
End Class
