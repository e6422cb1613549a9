' Manages dispatch-centre rows in the Centro_Despacho table and their links to warehouses in
' Centro_Despacho_Bodega, on top of the TManagerTable base. Every query runs on the connection of
' the inherited _Transaccion. The key being worked on (company, branch, centre) is read from the
' TRegCentroDespacho record in _Cols, so callers fill Col before calling Insert, Modify, Remove,
' ListKey or the warehouse methods. Read results go into the inherited _Data set, and ListKey
' copies its single row back into _Cols through Record_Load. Failures return False or Nothing with
' the text left in _MsgError, usually after logging it through Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TCentroDespacho
    Inherits TManagerTable

    '200504

    Dim _Cols As New TRegCentroDespacho

    ''' <summary>
    ''' The connection is handed to the base class, whose _Transaccion supplies the connection for
    ''' every query built in this class.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Metodos"

#Region "Propidades"
    ''' <summary>
    ''' The same record object is read by every query and written by Insert, ListKey, List and
    ''' Record_Load, so replacing it changes the key the next call works on.
    ''' </summary>
    Public Property Col As TRegCentroDespacho
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCentroDespacho)
            _Cols = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Writes a new centre for the company and branch already set in _Cols, with a centre id
    ''' computed here rather than supplied by the caller.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The id is stored in _Cols before the insert runs, so the caller can read the new key
            ' afterwards; it stays there even if the insert then fails.
            _Cols.Centro_Id = CInt(GetNext_Identity())

            Dim QInsert As New TInsert(_Transaccion.Conexion)
            With QInsert
                .Table = "Centro_Despacho"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Centro_Id", New TValue(_Cols.Centro_Id))
                .Into("Centro_Nombre", New TValue(_Cols.Nombre))
                .Into("Centro_Responsable", New TValue(_Cols.Responsable))
                ' The timestamp goes only to the database; _Cols.Fec_Actualizacion is not updated,
                ' so a later ListKey is needed to see the stored value.
                .Into("Centro_Fec_Actualizacion", New TValue(Now))
                If Not .Execute() Then
                    Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name, the responsible person and the timestamp change; the three key columns serve
    ''' purely as the filter, so a centre cannot be moved to another company, branch or id here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim QUpdate As New TUpdate(_Transaccion.Conexion)
            With QUpdate
                .Table = "Centro_Despacho"
                .SetValue("Centro_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Centro_Responsable", New TValue(_Cols.Responsable))
                .SetValue("Centro_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Centro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Centro_Id))
                If Not .Execute() Then
                    Metodos.Save_Msg(Me, .MSG_Error, "Update")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' Verifica_Se_Puede_Eliminar has already put its reason in _MsgError; throwing it
            ' sends that text through the Catch below, which logs it and stores it again.
            If Not Verifica_Se_Puede_Eliminar() Then Throw New Exception(_MsgError)
            Dim QDelete As New TDelete(_Transaccion.Conexion)
            With QDelete
                .Table = "Centro_Despacho"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Centro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Centro_Id))
                If Not .Execute() Then
                    Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the one centre named by the full key in _Cols and, on success, refreshes every field
    ''' of _Cols from the stored row.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        '200505
        Try

            Dim QListKey As New TQuery(_Transaccion.Conexion)
            With QListKey
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Centro_Id"))
                .Selected(New TField("A", "Centro_Nombre"))
                .Selected(New TField("A", "Centro_Responsable"))
                .Selected(New TField("A", "Centro_Fec_Actualizacion"))

                .From(New TFrom("Centro_Despacho", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Centro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Centro_Id))

                If .Open Then

                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads only Tables(0), so Clear runs before the fresh result
                        ' is added.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        '200504
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the centres of Param's company and branch, with columns aliased Id, Nombre
    ''' and Responsable and sorted by name, for list displays.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim QList As New TQuery(_Transaccion.Conexion)
            With QList
                .Selected(New TField("A", "Centro_Id", "Id"))
                .Selected(New TField("A", "Centro_Nombre", "Nombre"))
                .Selected(New TField("A", "Centro_Responsable", "Responsable"))
                .From(New TFrom("Centro_Despacho", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

                ' A name filter uses the Parecido operator on Param.Nombre and an id filter an
                ' exact match; any other TipoFiltro adds no extra condition and lists the whole
                ' branch.
                If Param.TipoFiltro = TParam.ParamNombre Then
                    .Where(New TField("A", "Centro_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.ParamId Then
                    .Where(New TField("A", "Centro_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                .OrdenBy(New TField("A", "Centro_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    ' An empty result still returns True; callers tell "no rows" apart from a
                    ' failed query through _Eof.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    '200504
                    _Cols.Initialize()
                    Return True
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the warehouses of the company and branch in _Cols that are linked to no dispatch
    ''' centre at all, which are the ones Relacionar_Bodega can accept.
    ''' </summary>
    Public Function Lista_Bodegas_Sin_Relacionar() As Boolean
        Try
            Dim QBodegas_No As New TQuery(_Transaccion.Conexion)
            With QBodegas_No
                ' The left join finds a link of the warehouse to any centre of the branch, as
                ' Relacionar_Bodega refuses those; only warehouses without one are returned.
                Dim J1 As New TJoin(TTipoJoin.Left, "Centro_Despacho_Bodega", "B", True)
                J1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                J1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                J1.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

                .Selected(New TField("A", "Bodega_Id", "Id"))
                .Selected(New TField("A", "Bodega_Nombre", "Nombre"))
                .From(New TFrom("Bodega", "A", True))
                .From(J1)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' Rows of Bodega without a matching link come out of the left join with
                ' B.Bodega_Id null, so this condition keeps exactly the unlinked warehouses.
                .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))

                If Not .Open() Then
                    Throw New Exception(.MSG_Error)
                End If
                ' No Clear runs first, so this table is added after whatever _Data already holds.
                _Data.Tables.Add(.Data)
            End With
            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Bodegas_Sin_Relacionar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Lista_Bodegas_Relacionadas() As Boolean
        'Devuelve las bodegas que estan asociadas al Centro de Despacho
        Try
            Dim QBodegas_No As New TQuery(_Transaccion.Conexion)
            With QBodegas_No
                ' The centre filter sits in the inner join's condition, so only warehouses linked
                ' to _Cols.Centro_Id survive the join.
                Dim J1 As New TJoin(TTipoJoin.Inner, "Centro_Despacho_Bodega", "B", True)
                J1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                J1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                J1.Where(New TField("B", "Centro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Centro_Id))
                J1.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

                .Selected(New TField("A", "Bodega_Id", "Id"))
                .Selected(New TField("A", "Bodega_Nombre", "Nombre"))
                .From(New TFrom("Bodega", "A", True))
                .From(J1)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

                If Not .Open() Then
                    Throw New Exception(.MSG_Error)
                End If
                ' The result is appended to _Data without clearing it first, as in
                ' Lista_Bodegas_Sin_Relacionar.
                _Data.Tables.Add(.Data)
            End With
            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Bodegas_Sin_Relacionadas")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the centres of the given company and branch as new records instead of a DataTable,
    ''' and leaves _Cols and _Data untouched.
    ''' </summary>
    Public Function Lista_Web(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegCentroDespacho)
        Try
            Dim Lista As New List(Of TRegCentroDespacho)

            Dim QList As New TQuery(_Transaccion.Conexion)
            With QList
                .Selected(New TField("A", "Centro_Id", "Id"))
                .Selected(New TField("A", "Centro_Nombre", "Nombre"))
                .Selected(New TField("A", "Centro_Responsable", "Responsable"))
                .From(New TFrom("Centro_Despacho", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

                .OrdenBy(New TField("A", "Centro_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    ' Emp_Id and Suc_Id come from the parameters, not from the query, which
                    ' selects neither; a null name or responsible makes CStr throw, and the Catch
                    ' then returns Nothing.
                    Lista = (From DataRow In .Data.Rows
                             Select New TRegCentroDespacho() With {
                             .Emp_Id = pEmp_Id,
                             .Suc_Id = pSuc_Id,
                             .Centro_Id = CLng(DataRow("Id")),
                             .Nombre = CStr(DataRow("Nombre")),
                             .Responsable = CStr(DataRow("Responsable"))
                             }).ToList

                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With
            ' With no rows this is an empty list; Nothing is returned only on failure, and callers
            ' must tell the two cases apart.
            Return Lista
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Links a warehouse to the centre in _Cols; a warehouse may belong to only one centre per
    ''' company and branch, so any existing link blocks the insert.
    ''' </summary>
    Public Function Relacionar_Bodega(ByVal pBodega_Id As Integer) As Boolean
        Try
            ' On True, Bodega_Esta_Relacionada has put the name of the owning centre in _MsgError,
            ' and that message is what the caller receives.
            If Bodega_Esta_Relacionada(pBodega_Id) Then Throw New Exception(_MsgError)
            Dim QAssign As New TInsert(_Transaccion.Conexion)
            With QAssign
                .Table = "Centro_Despacho_Bodega"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Centro_Id", New TValue(_Cols.Centro_Id))
                .Into("Bodega_Id", New TValue(pBodega_Id))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Relacionar_Bodega")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes one warehouse link of the centre in _Cols, but only if no pending delivery detail
    ''' still refers to that centre and warehouse.
    ''' </summary>
    Public Function Eliminar_Relacion_Bodega(ByVal pBodega_Id As Integer) As Boolean
        Try
            If Not Verifica_Se_Puede_Eliminar_Bodega(pBodega_Id) Then Throw New Exception(_MsgError)
            Dim QDelete As New TDelete(_Transaccion.Conexion)
            With QDelete
                .Table = "Centro_Despacho_Bodega"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Centro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Centro_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Eliminar_Relacion_Bodega")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols; callers must make sure that table
    ''' exists and has at least one row, as ListKey does.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        '200505

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            ' The column names here must match those selected in ListKey; the values are assigned
            ' from Object and converted implicitly.
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Centro_Id = .Item("Centro_Id")
            _Cols.Nombre = .Item("Centro_Nombre")
            _Cols.Responsable = .Item("Centro_Responsable")
            _Cols.Fec_Actualizacion = .Item("Centro_Fec_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' The next centre id is one more than the highest id in the same company and branch, for
    ''' example 7 becomes 8, so ids are numbered per branch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        '200501
        'Devuelve el siguiente Id disponible
        Dim QNext_Identity As New TQuery(_Transaccion.Conexion)
        With QNext_Identity
            .Selected(New TMax(New TField("A", "Centro_Id"), "Maximo"))
            .From(New TFrom("Centro_Despacho", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If .Open Then

                ' MAX over no rows yields null, so the first centre of a branch gets id 1.
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    GetNext_Identity = 1
                Else
                    GetNext_Identity = .Data.Rows(0)("Maximo") + 1
                End If

            Else
                ' A failed query raises its error to the caller.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Checks whether the warehouse is linked to any centre of the _Cols company and branch, not
    ''' only the current centre, by pairing each link row with its Centro_Despacho row.
    ''' </summary>
    Private Function Bodega_Esta_Relacionada(ByVal pBodega_Id As Integer) As Boolean
        Dim QRelacionada As New TQuery(_Transaccion.Conexion)
        With QRelacionada
            .Selected(New TField("B", "Centro_Nombre"))
            .From(New TFrom("Centro_Despacho_Bodega", "A", True))
            .From(New TFrom("Centro_Despacho", "B", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))

            ' These conditions join the two FROM tables on the full centre key, so the message can
            ' show the centre name instead of its id.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("B", "Centro_Id"), OperadoresFiltros.Igual, New TField("A", "Centro_Id"))
            If .Open Then
                If .RowCount > 0 Then
                    ' When there are several rows only the first centre is named; the text is kept
                    ' in _MsgError for Relacionar_Bodega to throw.
                    _MsgError = "La bodega ya está relacionada con el centro de despacho " & .Data.Rows(0).Item("Centro_Nombre")
                    Return True
                Else
                    _MsgError = ""
                    Return False
                End If
            Else
                QRelacionada = Nothing
                ' The With block holds its own reference to the query, so .MSG_Error is still read
                ' even though the variable was just set to Nothing; the exception goes to the
                ' caller's Try.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Any pending-delivery detail row for this centre and warehouse blocks unlinking; the reason
    ''' is only stored in _MsgError here and gets logged by Eliminar_Relacion_Bodega's Catch.
    ''' </summary>
    Private Function Verifica_Se_Puede_Eliminar_Bodega(ByVal pBodega_Id As Integer) As Boolean
        Try
            Dim QDetalle_Vale As New TQuery(_Transaccion.Conexion)
            With QDetalle_Vale
                .Selected(New TField("Factura_id"))
                .From(New TFrom("factura_detalle_pendiente_entrega", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
                .Where(New TField("Centro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Centro_Id))

                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                End If

                If .RowCount > 0 Then
                    Throw New Exception("La Bodega no se puede desligar del Centro de Despacho ya que tiene vales asociados.")
                End If

                QDetalle_Vale = Nothing
                Return True
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A centre with any warehouse links cannot be removed, so callers first unlink each warehouse
    ''' through Eliminar_Relacion_Bodega, which has its own pending-delivery check.
    ''' </summary>
    Private Function Verifica_Se_Puede_Eliminar() As Boolean
        Try

            Dim QBodegas As New TQuery(_Transaccion.Conexion)
            With QBodegas
                .Selected(New TField("Bodega_Id"))
                .From(New TFrom("Centro_Despacho_Bodega", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Centro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Centro_Id))

                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                End If

                ' The message goes to _MsgError through the Catch below, where Remove picks it up
                ' and rethrows it.
                If .RowCount > 0 Then
                    Throw New Exception("El Centro de Despacho no puede ser eliminado ya que tiene Bodegas Asociadas.")
                End If

                QBodegas = Nothing
                Return True
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function



#End Region

End Class
