' Maintains the links in Factura_Observacion_x_Grupo that attach observations from
' Factura_Observacion to an observation group for a company, and the per-article observation
' values in Articulo_Observacion. Key values travel through _Cols: callers or Modify set Emp_Id,
' Observ_Id and GrupoObs_Id, the key queries read them, and ListKey refills them, including
' Consecutivo, from the row it finds. List builds a grid of observations with an Asociado flag for
' one group, and Modify writes a grid of that kind back row by row, inserting, refreshing or
' removing links. Remove and Remove_Grupo log each deleted link's Consecutivo to TBitTablaBorrar.
' Read methods replace _Data with the query result and set _Eof and _MsgError, and failures are
' logged through Save_Msg and reported as False or Nothing rather than thrown, except from
' Existe_Observacion_x_Grupo.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TObservacionXGrupos
    Inherits TManagerTable

    ''' <summary>
    ''' Key of the link being worked on. Modify overwrites it for each row, Record_Load fills it
    ''' from a found row, and ListKey, Remove, ListKey_Grupo and Remove_Grupo build their filters
    ''' from it.
    ''' </summary>
    Private _Cols As TRegObservacionXGrupos = New TRegObservacionXGrupos

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Callers set Emp_Id, Observ_Id and GrupoObs_Id here before calling ListKey or Remove, and
    ''' Emp_Id and GrupoObs_Id before ListKey_Grupo or Remove_Grupo.
    ''' </summary>
    Public Property Col() As TRegObservacionXGrupos
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegObservacionXGrupos)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' This override always reports False. In the code shown, new links are written only by the
    ''' insert branch of Modify.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Each row of _Data.Tables(0) must carry Emp_Id, Observ_Id, GrupoObs_Id and Asociado. A
    ''' checked row ends up linked, with its timestamp set to now, and an unchecked row ends up
    ''' unlinked. An empty table writes nothing and returns True.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            If Not IsNothing(_Data) Then
                Dim lRow As DataRow = Nothing
                ' One update and one insert builder serve the whole loop. Each is cleared before
                ' use so the previous row's table, values and filters do not carry over.
                Dim LUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                Dim LInsert As TInsert = New TInsert(_Transaccion.Conexion)
                For Each lRow In _Data.Tables(0).Rows
                    _Cols.Emp_Id = lRow.Item("Emp_Id")
                    _Cols.Observ_Id = lRow.Item("Observ_Id")
                    _Cols.GrupoObs_Id = lRow.Item("GrupoObs_Id")
                    ' A DBNull or non-boolean Asociado makes CBool throw, which lands in the Catch
                    ' and returns False. Rows before it have already been written.
                    If CBool(lRow.Item("Asociado")) Then
                        ' For an existing link only GrupoObs_Fec_Actualizacion is refreshed, so
                        ' toggling a row that is already checked never creates a duplicate.
                        If Existe_Observacion_x_Grupo() Then
                            LUpdate.Clear()
                            LUpdate.Table = "Factura_Observacion_x_Grupo"
                            LUpdate.SetValue("GrupoObs_Fec_Actualizacion", New TValue(Now))
                            LUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            LUpdate.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))
                            LUpdate.Where(New TField("GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoObs_Id))
                            ' Throwing here ends the loop at the first failed row. Writes made for
                            ' earlier rows have already executed on the transaction's connection.
                            If Not LUpdate.Execute Then Throw New Exception(LUpdate.MSG_Error)
                        Else
                            LInsert.Clear()
                            LInsert.Table = "Factura_Observacion_x_Grupo"
                            LInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            LInsert.Into("Observ_Id", New TValue(_Cols.Observ_Id))
                            LInsert.Into("GrupoObs_Id", New TValue(_Cols.GrupoObs_Id))
                            LInsert.Into("GrupoObs_Fec_Actualizacion", New TValue(Now))
                            If Not LInsert.Execute Then Throw New Exception(LInsert.MSG_Error)
                        End If
                    Else
                        ' Remove deletes only when ListKey finds the link, so unchecking a row
                        ' that was never linked writes nothing. A False result from a miss does
                        ' not stop the loop, but a failed delete or log write does.
                        _Eof = False
                        If Not Remove() AndAlso Not _Eof Then Throw New Exception(_MsgError)
                    End If
                Next
                Return True
            Else
                _MsgError = "No hay datos"
                Return False
            End If
        Catch ex As Exception
            ' Every failure inside the loop is logged once under "Modify", and its text is kept in
            ' _MsgError for the caller.
            Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Order matters: ListKey must run first because it loads Consecutivo into _Cols, which the
    ''' deletion log needs. When no link matches, the method returns False without deleting or
    ''' logging.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            If ListKey() Then
                Dim LDelete As TDelete = New TDelete(_Transaccion.Conexion)
                LDelete.Table = "Factura_Observacion_x_Grupo"
                LDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                LDelete.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))
                LDelete.Where(New TField("GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoObs_Id))
                ' The log entry is written only after the delete succeeds. If writing the log
                ' fails, the method still returns False even though the row is gone.
                If LDelete.Execute Then
                    Dim LBit As New TBitTablaBorrar(Me._Transaccion.Conexion)
                    LBit.Col.Tabla_Nombre = "Factura_Observacion_x_Grupo"
                    LBit.Col.Consecutivo = _Cols.Consecutivo
                    If LBit.Insert() Then
                        Return True
                    Else
                        Throw New Exception(LBit.MSG_Error)
                    End If

                Else
                    Throw New Exception(LDelete.MSG_Error)
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the link matching all three key values in _Cols. A hit replaces _Data with the
    ''' result and loads its first row into _Cols. A miss sets _Eof to True, sets _MsgError to "No
    ''' hay datos" and re-initializes _Cols, so the key values must be set again before reuse. A
    ''' query failure returns False but leaves _Eof unchanged, which is what lets Modify tell a miss
    ''' from an error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim LSelect As TQuery = New TQuery(_Transaccion.Conexion)
            LSelect.Selected(New TField("A", "Consecutivo"))
            LSelect.Selected(New TField("A", "Emp_Id"))
            LSelect.Selected(New TField("A", "GrupoObs_Id"))
            LSelect.Selected(New TField("A", "Observ_Id"))
            LSelect.Selected(New TField("A", "GrupoObs_Fec_Actualizacion"))
            LSelect.From(New TFrom("Factura_Observacion_x_Grupo", "A", True))
            LSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LSelect.Where(New TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoObs_Id))
            LSelect.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))
            If LSelect.Open Then
                If LSelect.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(LSelect.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(LSelect.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lists the observations of Factura_Observacion in Observ_Orden order, each with an Asociado
    ''' column for the group Param.Id. The join is a LEFT join, so observations with no link still
    ''' appear.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim lVirtualFobrid As TJoin = New TJoin(TTipoJoin.LEFT, "Factura_Observacion_x_Grupo", "B", True)
            lVirtualFobrid.Where(New TField("B", "Observ_Id"), OperadoresFiltros.Igual, New TField("A", "Observ_Id"))
            lVirtualFobrid.Where(New TField("B", "GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ' Asociado comes from the joined group id, with a null replaced by 0, through a CASE
            ' that maps 0 to 0 and any other value to 1. For example, with Param.Id = 5, an
            ' observation linked to group 5 joins, has GrupoObs_Id 5 and gets 1, while one linked
            ' only to group 7 does not join, becomes 0 and gets 0.
            Dim lIsnull As TIsNull = New TIsNull(New TField("B", "GrupoObs_Id"), New TValue(0))
            Dim lCase As TCase = New TCase(lIsnull, New TValue(1), "Asociado")
            lCase.AddWhen(New TValue(0), New TValue(0))
            Dim LSelect As TQuery = New TQuery(_Transaccion.Conexion)
            LSelect.Selected(New TField("A", "Observ_Id", "Id"))
            LSelect.Selected(New TField("A", "Observ_Nombre", "Nombre"))
            LSelect.Selected(lCase)
            LSelect.From(New TFrom("Factura_Observacion", "A", True))
            LSelect.From(lVirtualFobrid)
            ' A blank filter lists every observation type, and a non-blank one keeps only rows
            ' whose Observ_Tipo equals the trimmed text. A Filtro of Nothing makes Trim throw,
            ' which is caught and returns False.
            If Param.Filtro.Trim() <> "" Then
                LSelect.Where(New TField("A", "Observ_Tipo"), OperadoresFiltros.Igual, New TValue(Param.Filtro.Trim()))
            End If
            LSelect.OrdenBy(New TField("A", "Observ_Orden"))
            If LSelect.Open Then
                ' An empty result still returns True, with _Eof set to True and an empty table in
                ' _Data.
                _Eof = (LSelect.RowCount <= 0)
                Clear()
                _Data.Tables.Add(LSelect.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, LSelect.MSG_Error, "List")
                _MsgError = LSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the link is missing, which in Modify leads to the insert path. A failed
    ''' query is raised to the caller.
    ''' </summary>
    Private Function Existe_Observacion_x_Grupo() As Boolean
        ' Only the row count is used. The query failure is rethrown with Throw so that Modify's
        ' Catch records it and aborts the loop.
        Try
            Dim LSelect As TQuery = New TQuery(_Transaccion.Conexion)
            LSelect.Selected(New TField("Observ_Id"))
            LSelect.From(New TFrom("Factura_Observacion_x_Grupo", True))
            LSelect.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LSelect.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))
            LSelect.Where(New TField("GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoObs_Id))
            If LSelect.Open Then
                If LSelect.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, LSelect.MSG_Error, "Existe_Observacion_x_Grupo")
                Throw New Exception(LSelect.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns only the observations actually linked to group Param.Id for company Param.Empresa,
    ''' joined to Factura_Observacion for the name. It uses the same Id and Nombre aliases as List
    ''' but has no Asociado flag.
    ''' </summary>
    Public Function ObservacionxGrupoList(ByVal Param As ParamFilter) As Boolean
        Try
            Dim LSelect As TQuery = New TQuery(_Transaccion.Conexion)
            LSelect.Selected(New TField("A", "Observ_Id", "Id"))
            LSelect.Selected(New TField("B", "Observ_Nombre", "Nombre"))
            LSelect.From(New TFrom("Factura_Observacion_x_Grupo", "A", True))
            LSelect.From(New TFrom("Factura_Observacion", "B", True))
            LSelect.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TField("B", "Observ_Id"))
            LSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            LSelect.Where(New TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            If LSelect.Open Then
                _Eof = (LSelect.RowCount <= 0)
                Clear()
                _Data.Tables.Add(LSelect.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, LSelect.MSG_Error, "List")
                _MsgError = LSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists, for company pEmpresa, the custom observation values of articles whose Grupo_Obs_ID is
    ''' pGrupo. The result is returned as the DataSet held in _Data, or Nothing on failure.
    ''' </summary>
    Public Function ObservacionCustom_Lista(ByVal pEmpresa As Int32, ByVal pGrupo As Int32, ByVal pObservacion As Int32, ByVal pCustom As String) As DataSet
        '-----------------------------------------------------------------------------------------------------
        ' Objetivo          : Lista de Articulos 
        '-----------------------------------------------------------------------------------------------------
        Try
            Dim LSelect As TQuery = New TQuery(_Transaccion.Conexion)
            '-------SELECCION DE CAMPOS
            LSelect.Selected(New TField("AE", "Articulo_id", "Art_Id"))
            LSelect.Selected(New TField("C", "Articulo_Nombre", "Art_Nombre"))
            LSelect.Selected(New TField("AE", "Observ_Id"))
            LSelect.Selected(New TField("AE", "Observ_Custom_Id", "Id"))
            LSelect.Selected(New TField("AE", "ArtObs_Valor", "Valor"))
            ' Nombre falls back to the raw ArtObs_Valor when the custom value's name is null.
            LSelect.Selected(New TIsNull(New TField("AC", "Observ_Custom_Nombre"), New TField("AE", "ArtObs_Valor"), "Nombre"))
            '-------TABLAS
            LSelect.From(New TFrom("Articulo", "C", True))
            LSelect.From(New TFrom("Factura_Observacion", "D", True))
            LSelect.From(New TFrom("Articulo_Observacion ", "AE", True))
            ' ArtObs_Valor holds the custom value's id as text, so Observ_Custom_Id is cast to
            ' varchar for the comparison. For example, a value of "12" matches custom id 12.
            Dim LObsCotum As TJoin = New TJoin(TTipoJoin.INNER, "Articulo_Observ_Custom", "AC", True)
            LObsCotum.Where(New TField("AE", "Emp_Id"), OperadoresFiltros.Igual, New TField("AC", "Emp_Id"))
            LObsCotum.Where(New TField("AE", "Observ_Id"), OperadoresFiltros.Igual, New TField("AC", "Observ_Id"))
            LObsCotum.Where(New TField("AE", "ArtObs_Valor"), OperadoresFiltros.Igual, New TCast(New TField("AC", "Observ_Custom_Id"), TypeField.Varchar))
            LSelect.From(LObsCotum)
            '-------FILTROS DE SELECT
            LSelect.Where(New TField("AE", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            LSelect.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("AE", "Emp_id"))
            LSelect.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("AE", "Articulo_id"))
            LSelect.Where(New TField("C", "Grupo_Obs_ID"), OperadoresFiltros.Igual, New TValue(pGrupo))
            LSelect.Where(New TField("D", "Observ_Id"), OperadoresFiltros.Igual, New TField("AE", "Observ_Id"))
            '-------FILTRO DE EXICTS
            Dim LExisteObserConsutm As TExists = New TExists(_Transaccion.Conexion)
            LExisteObserConsutm.From(New TFrom("Articulo_Observ_Custom", "A", True))
            LExisteObserConsutm.From(New TFrom("Articulo_Observacion", "B", True))
            LExisteObserConsutm.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            LExisteObserConsutm.Where(New TField("B", "Observ_Id"), OperadoresFiltros.Igual, New TValue(pObservacion))
            LExisteObserConsutm.Where(New TField("A", "Observ_Custom_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pCustom))
            LExisteObserConsutm.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            LExisteObserConsutm.Where(New TField("A", "Observ_Custom_Id"), OperadoresFiltros.Igual, New TField("B", "ArtObs_Valor"))
            LExisteObserConsutm.Where(New TField("AE", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            LExisteObserConsutm.Where(New TField("AE", "Observ_Custom_Id"), OperadoresFiltros.Igual, New TField("B", "Observ_Custom_Id"))
            LExisteObserConsutm.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TField("B", "Observ_Id"))
            LSelect.AndExits(LExisteObserConsutm)
            ' Rows are grouped by article, then by custom value id, then by the observation's
            ' display order.
            LSelect.OrdenBy(New TField("AE", "Articulo_id"))
            LSelect.OrdenBy(New TField("AE", "Observ_Custom_Id"))
            LSelect.OrdenBy(New TField("D", "Observ_Orden"))
            If LSelect.Open Then
                _Eof = (LSelect.RowCount <= 0)
                Clear()
                _Data.Tables.Add(LSelect.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return _Data
            Else
                Save_Msg(Me, LSelect.MSG_Error, "ObservacionCustom_Lista")
                _MsgError = LSelect.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces, rather than adds to, the observation values of one article. All existing rows for
    ''' pEmp_Id and pArt_id are deleted first, then one row is inserted for each row of
    ''' pDs.Tables(0). An empty table leaves the article with no values and returns True. Deleted
    ''' rows here are not logged to TBitTablaBorrar.
    ''' </summary>
    Public Function Observacion_Articulo_Insert(ByVal pEmp_Id As Int32, ByVal pArt_id As String, ByVal pDs As DataSet) As Boolean
        Try
            'Borrar
            Dim LDelete As TDelete = New TDelete(_Transaccion.Conexion)
            LDelete.Table = "Articulo_Observacion"
            LDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            LDelete.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))
            If Not LDelete.Execute Then
                Save_Msg(Me, LDelete.MSG_Error, "Remove")
                _MsgError = LDelete.MSG_Error
                Return False
            End If

            'borrado
            Dim LInsert As TInsert = New TInsert(_Transaccion.Conexion)
            ' Each row must supply Observ_Id, ID and Valor, as ObservacionCustom_Lista returns
            ' them. "ID" finds the "Id" alias because DataRow column lookup ignores case when no
            ' exact match exists.
            For Each lRow As DataRow In pDs.Tables(0).Rows
                LInsert.Clear()
                LInsert.Table = "Articulo_Observacion"
                LInsert.Into("Emp_Id", New TValue(pEmp_Id))
                LInsert.Into("Articulo_Id", New TValue(pArt_id))
                LInsert.Into("Observ_Id", New TValue(lRow.Item("Observ_Id")))
                LInsert.Into("Observ_Custom_Id", New TValue(lRow.Item("ID")))
                LInsert.Into("ArtObs_Valor", New TValue(lRow.Item("Valor")))
                LInsert.Into("ArtObs_Fec_Actualizacion", New TValue(Now))
                ' Stops at the first failed insert and returns False. The delete and any earlier
                ' inserts have already run on the transaction's connection.
                If Not LInsert.Execute Then
                    Save_Msg(Me, LInsert.MSG_Error, "Insert")
                    _MsgError = LInsert.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every link of group GrupoObs_Id for company Emp_Id into _Data. Record_Load is not
    ''' called, because this query lacks Consecutivo and the date, so _Cols keeps the caller's
    ''' values on a hit.
    ''' </summary>
    Public Function ListKey_Grupo() As Boolean
        Try
            Dim LSelect As TQuery = New TQuery(_Transaccion.Conexion)
            LSelect.Selected(New TField("A", "Emp_Id"))
            LSelect.Selected(New TField("A", "Observ_Id"))
            LSelect.Selected(New TField("A", "GrupoObs_Id"))
            LSelect.From(New TFrom("Factura_Observacion_x_Grupo", "A", True))
            LSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LSelect.Where(New TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoObs_Id))
            If LSelect.Open Then
                If LSelect.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(LSelect.Data)
                    Return True
                Else
                    ' On a miss _Cols is re-initialized, so Emp_Id and GrupoObs_Id must be set
                    ' again before, for example, calling Remove_Grupo.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(LSelect.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Grupo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every link of one group for one company and logs each of them. A group with no links
    ''' returns True without writing anything.
    ''' </summary>
    Public Function Remove_Grupo() As Boolean
        Try
            Dim LSelect As TQuery = New TQuery(_Transaccion.Conexion)
            LSelect.Selected(New TField("A", "Consecutivo"))
            LSelect.From(New TFrom("Factura_Observacion_x_Grupo", "A", True))
            LSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LSelect.Where(New TField("A", "GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoObs_Id))
            If LSelect.Open Then
                If LSelect.RowCount > 0 Then
                    ' All log rows are written before the delete, so a failed log insert throws
                    ' before any link is removed. For example, a group with three links gets three
                    ' TBitTablaBorrar rows and then one delete that removes all three.
                    For i As Int32 = 0 To LSelect.RowCount - 1
                        Dim lbit As TBitTablaBorrar = New TBitTablaBorrar(_Transaccion.Conexion)
                        lbit.Col.Tabla_Nombre = "Factura_Observacion_x_Grupo"
                        lbit.Col.Consecutivo = LSelect.Data.Rows(i).Item("Consecutivo")
                        If Not lbit.Insert() Then
                            Throw New Exception(lbit.MSG_Error)
                        End If
                    Next
                    Dim LDelete As TDelete = New TDelete(_Transaccion.Conexion)
                    LDelete.Table = "Factura_Observacion_x_Grupo"
                    LDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    LDelete.Where(New TField("GrupoObs_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoObs_Id))
                    If Not LDelete.Execute Then
                        Throw New Exception(LDelete.MSG_Error)
                    End If
                End If
            Else
                Throw New Exception(LSelect.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove_Grupo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of _Data.Tables(0). That table must contain Consecutivo,
    ''' Emp_Id, Observ_Id, GrupoObs_Id and GrupoObs_Fec_Actualizacion, which is the column set
    ''' ListKey selects.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Consecutivo = .Item("Consecutivo")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Observ_Id = .Item("Observ_Id")
            _Cols.GrupoObs_Id = .Item("GrupoObs_Id")
            _Cols.Fec_Actualizacion = .Item("GrupoObs_Fec_Actualizacion")
        End With
    End Sub
    ''' <summary>
    ''' The inserts in Modify set no Consecutivo and do not call this method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
