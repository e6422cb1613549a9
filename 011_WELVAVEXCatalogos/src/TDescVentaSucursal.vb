' Manages the Descuento_Venta_Sucursal table, which links a discount (Emp_ID, Descuento_ID) to
' branches (Suc_ID), on top of the TManagerTable base that supplies _Transaccion, the _Data
' DataSet, _Eof and _MsgError. The single-row operations Insert, Modify, Remove and ListKey take
' their key from the Col record, and List, Lista and Lista_Descuento return matching rows either
' in _Data or as a list of records. Obtener_Niveles fills _Data with a company's branches plus a
' writable Activo flag set to False. Save then reads those rows inside one transaction to rebuild
' the discount's branch links and to stamp one update date on the links, the discount header and
' its detail table. Most methods report failure through a False or Nothing result with the text in
' _MsgError instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TDescVentaSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. Its Emp_ID, Descuento_ID and Suc_ID feed the WHERE clauses and inserted
    ''' values of nearly every method, Record_Load overwrites it from the first loaded row, and
    ''' List, Obtener_Niveles and a not-found ListKey reset it with Initialize.
    ''' </summary>
    Dim _Cols As New TRegDescVenta_Sucursal
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegDescVenta_Sucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDescVenta_Sucursal)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Adds one link row built from Col's three key fields and stamps Descuento_Fec_Actualizacion
    ''' with the current time. It runs on _Transaccion.Conexion, so whether the row is committed
    ''' depends on the transaction state of the caller. A failed Execute is logged under "Insert"
    ''' and its message copied to _MsgError; an exception is handled the same way.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim qInsert As New TInsert(_Transaccion.Conexion)
            qInsert.Table = "Descuento_Venta_Sucursal"

            qInsert.Into("Emp_ID", New TValue(_Cols.Emp_ID))
            qInsert.Into("Descuento_ID", New TValue(_Cols.Descuento_ID))
            qInsert.Into("Suc_ID", New TValue(_Cols.Suc_ID))
            qInsert.Into("Descuento_Fec_Actualizacion", New TValue(Now))

            If Not qInsert.Execute Then
                Save_Msg(Me, qInsert.MSG_Error, "Insert")
                _MsgError = qInsert.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The update date is the only column set, and the full three-part key selects the row, so this
    ''' call only refreshes that link's timestamp.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim qUpdate As New TUpdate(_Transaccion.Conexion)
            qUpdate.Table = "Descuento_Venta_Sucursal"
            qUpdate.SetValue("Descuento_Fec_Actualizacion", New TValue(Now))
            qUpdate.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qUpdate.Where(New TField("Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
            qUpdate.Where(New TField("Suc_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_ID))
            If Not qUpdate.Execute Then
                Save_Msg(Me, qUpdate.MSG_Error, "Modify")
                _MsgError = qUpdate.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the link matching the full three-part key. Unlike BorrarDescuentoXSucursal, it
    ''' writes nothing to TBitTablaBorrar before deleting.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim qDelete As New TDelete(_Transaccion.Conexion)
            qDelete.Table = "Descuento_Venta_Sucursal"
            qDelete.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qDelete.Where(New TField("Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
            qDelete.Where(New TField("Suc_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_ID))
            If Not qDelete.Execute Then
                Save_Msg(Me, qDelete.MSG_Error, "Remove")
                _MsgError = qDelete.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the exact key in Col. On a hit it replaces _Data's contents with the result and
    ''' Record_Load copies the first row into Col. With no rows it sets _Eof, sets "No hay datos",
    ''' resets Col and returns False; a query error also returns False, so only _MsgError tells the
    ''' two apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qList As New TQuery(_Transaccion.Conexion)
            qList.Selected(New TField("A", "Emp_ID"))
            qList.Selected(New TField("A", "Descuento_ID"))
            qList.Selected(New TField("A", "Suc_ID"))

            qList.From(New TFrom("Descuento_Venta_Sucursal", "A", True))

            qList.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qList.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
            qList.Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_ID))

            If qList.Open Then
                If qList.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(qList.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, qList.MSG_Error, "ListKey")
                _MsgError = qList.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same three-key filter as ListKey, but returns True even when no rows match, leaving
    ''' only _Eof to signal that. It resets Col instead of loading it, so the rows are read from
    ''' _Data.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim qList As New TQuery(_Transaccion.Conexion)
            qList.Selected(New TField("A", "Emp_ID"))
            qList.Selected(New TField("A", "Descuento_ID"))
            qList.Selected(New TField("A", "Suc_ID"))

            qList.From(New TFrom("Descuento_Venta_Sucursal", "A", True))

            qList.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qList.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
            qList.Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_ID))

            If qList.Open Then
                ' _Eof is derived from the row count, e.g. 0 rows gives True and 3 rows gives
                ' False.
                _Eof = (qList.RowCount <= 0)
                Clear()
                _Data.Tables.Add(qList.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qList.MSG_Error, "List")
                _MsgError = qList.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the rows matching Col's three keys as new records, without touching _Data or Col. A
    ''' successful query with no rows gives an empty list, while a failed query or an exception
    ''' gives Nothing, so callers must check for Nothing separately from an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegDescVenta_Sucursal)
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            Dim ListaDescuento As New List(Of TRegDescVenta_Sucursal)

            qry.Selected(New TField("A", "Emp_ID"))
            qry.Selected(New TField("A", "Descuento_ID"))
            qry.Selected(New TField("A", "Suc_ID"))

            qry.From(New TFrom("Descuento_Venta_Sucursal", "A", True))

            qry.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qry.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
            qry.Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_ID))

            If qry.Open Then
                If qry.RowCount > 0 Then
                    ListaDescuento = (From DataRow In qry.Data.Rows
                    Select New TRegDescVenta_Sucursal With {
                        .Emp_ID = DataRow("Emp_ID"),
                            .Descuento_ID = DataRow("Descuento_ID"),
                            .Suc_ID = DataRow("Suc_ID")
                        }).ToList()
                End If
            Else
                Save_Msg(Me, qry.MSG_Error, "Lista")
                _MsgError = qry.MSG_Error
                ListaDescuento = Nothing
            End If

            Return ListaDescuento

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters on Descuento_ID alone, so it returns that discount's branch links for every Emp_ID
    ''' in the table. A query failure is thrown and caught within this method, logged under "Lista",
    ''' and ends in Nothing.
    ''' </summary>
    Public Function Lista_Descuento(ByVal Param As ParamFilter) As List(Of TRegDescVenta_Sucursal)
        Try
            Dim ListaDescuento As New List(Of TRegDescVenta_Sucursal)
            Dim qList As New TQuery(_Transaccion.Conexion)

            qList.Selected(New TField("A", "Descuento_ID"))
            qList.Selected(New TField("A", "Suc_ID"))
            qList.Selected(New TField("A", "Emp_ID"))

            qList.From(New TFrom("Descuento_Venta_Sucursal", "A", True))
            qList.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))

            If qList.Open Then
                ' There is no RowCount check here: a query that returns zero rows produces an
                ' empty list, not Nothing.
                ListaDescuento = (From DataRow In qList.Data.Rows
                Select New TRegDescVenta_Sucursal With {
                    .Emp_ID = DataRow("Emp_ID"),
                    .Descuento_ID = DataRow("Descuento_ID"),
                    .Suc_ID = DataRow("Suc_ID")
                }).ToList
            Else
                Throw New Exception(qList.MSG_Error)
            End If

            Return ListaDescuento

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Expects _Data table 0 to hold branch rows carrying an Activo flag (the shape Obtener_Niveles
    ''' produces) and Col to hold the discount's Emp_ID and Descuento_ID. vFecha_Act is captured
    ''' once so all three steps write the identical timestamp. Each helper returns False with its
    ''' message left in _MsgError, and that message is turned into an exception here so the single
    ''' Catch rolls back everything done so far.
    ''' </summary>
    Public Function Save(pEsCedi As Boolean) As Boolean
        Try
            Dim vFecha_Act As Date = Now
            ' The transaction starts before the first delete so that the delete, the re-inserts
            ' and the three timestamp updates commit or roll back as one unit.
            _Transaccion.BeginTransaction()
            If Not Salvar_Sucursales_Descuento(pEsCedi, vFecha_Act) Then Throw New Exception(_MsgError)
            If Not Modificar_Descuento(vFecha_Act) Then Throw New Exception(_MsgError)
            If Not Modificar_Detalle(vFecha_Act) Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the links for one kind of branch only. It deletes this discount's rows whose branch
    ''' in Sucursal has Suc_Cedi equal to pEsCedi, which leaves the other kind's links in place,
    ''' then inserts one row for each _Data row marked Activo. Example: with pEsCedi False, existing
    ''' links 3 and 5, and a grid marking 5 and 7 active (all non-Cedi), rows 3 and 5 are deleted
    ''' and rows 5 and 7 are inserted.
    ''' </summary>
    Private Function Salvar_Sucursales_Descuento(pEsCedi As Boolean, pFecha_Act As Date) As Boolean
        Try
            Dim qDelete As New TDelete(_Transaccion.Conexion)

            qDelete.Table = "Descuento_Venta_Sucursal"
            ' Table names the target, and the two From entries together with the conditions below
            ' join A to Sucursal B on Emp_Id and Suc_Id, so the Suc_Cedi test on B decides which
            ' rows of A are removed.
            qDelete.From(New TFrom("Descuento_Venta_Sucursal", "A", True))
            qDelete.From(New TFrom("Sucursal", "B", True))

            qDelete.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qDelete.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
            qDelete.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            qDelete.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            qDelete.Where(New TField("B", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(pEsCedi))

            If Not qDelete.Execute() Then
                _MsgError = qDelete.MSG_Error
                Throw New Exception(_MsgError)
            End If

            ' Emp_id, Descuento_id and Suc_id for each insert come from the grid row itself, not
            ' from Col, so every row must carry all four columns, including Activo.
            For Each vRow As DataRow In _Data.Tables.Item(0).Rows
                Dim qInsert As New TInsert(_Transaccion.Conexion)
                ' Activo is used directly as a Boolean. Rows left False are skipped, so a branch
                ' that was unchecked stays deleted after the delete above.
                If vRow("Activo") Then
                    qInsert.Table = "Descuento_Venta_Sucursal"
                    qInsert.Into("Emp_ID", New TValue(vRow("Emp_id")))
                    qInsert.Into("Descuento_ID", New TValue(vRow("Descuento_id")))
                    qInsert.Into("Suc_ID", New TValue(vRow("Suc_id")))
                    qInsert.Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))

                    If Not qInsert.Execute Then
                        _MsgError = qInsert.MSG_Error
                        Throw New Exception(_MsgError)
                    End If
                End If
            Next

            ' This filters only on Emp_Id and Descuento_Id, so it also stamps the links of the
            ' other branch kind that the delete left untouched, and every link of the discount
            ' ends up with the same date.
            Dim qUpdate As New TUpdate(_Transaccion.Conexion)
            qUpdate.Table = "Descuento_Venta_Sucursal"
            qUpdate.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))
            qUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qUpdate.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
            ' This step returns False instead of throwing, but both paths leave _MsgError set, and
            ' Save turns that into an exception either way.
            If qUpdate.Execute Then
                Return True
            Else
                _MsgError = qUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps the discount's header row in Descuento_Venta with the same date Save passed to the
    ''' other steps.
    ''' </summary>
    Private Function Modificar_Descuento(pFecha_Act As Date) As Boolean
        Try
            Dim qUpdate As New TUpdate(_Transaccion.Conexion)
            qUpdate.Table = "Descuento_Venta"
            qUpdate.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))
            qUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qUpdate.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))

            If qUpdate.Execute Then
                Return True
            Else
                _MsgError = qUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the discount's Tipo_Id from Descuento_Venta and stamps the matching detail table: 0
    ''' selects Descuento_Venta_Articulo, 1 Categoria, 2 Departamento and 3 Proveedor. Example:
    ''' Tipo_Id 2 updates the Descuento_Venta_Departamento rows with this Emp_Id and Descuento_Id.
    ''' An unknown type, a missing discount or a query error returns False, which makes Save roll
    ''' back.
    ''' </summary>
    Private Function Modificar_Detalle(pFecha_Act As Date) As Boolean
        Try
            Dim qTipo As New TQuery(_Transaccion.Conexion)
            qTipo.Selected(New TField("A", "Tipo_Id"))
            qTipo.From(New TFrom("Descuento_Venta", "A", True))
            qTipo.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qTipo.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))

            If qTipo.Open Then
                If qTipo.RowCount > 0 Then
                    Dim qUpdate As New TUpdate(_Transaccion.Conexion)
                    ' Only the first returned row is read; the filter on Emp_ID and Descuento_ID
                    ' is expected to match one header.
                    Select Case CInt(qTipo.Data.Rows(0).Item("Tipo_Id"))
                        Case 0 'Articulo
                            qUpdate.Table = "Descuento_Venta_Articulo"
                        Case 1 'Categoria
                            qUpdate.Table = "Descuento_Venta_Categoria"
                        Case 2 'Departamento
                            qUpdate.Table = "Descuento_Venta_Departamento"
                        Case 3 'Proveedor
                            qUpdate.Table = "Descuento_Venta_Proveedor"
                        Case Else
                            _MsgError = "El tipo de descuento no ha sido definido"
                            Return False
                    End Select
                    qUpdate.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))
                    qUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                    qUpdate.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))

                    If qUpdate.Execute Then
                        Return True
                    Else
                        _MsgError = qUpdate.MSG_Error
                        Return False
                    End If
                Else
                    _MsgError = "El Descuento no existe"
                    Return False
                End If
            Else
                _MsgError = qTipo.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of table 0 into Col after clearing it. Within this class it runs only
    ''' after ListKey has confirmed at least one row, because Rows(0) would throw on an empty table.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables.Item(0).Rows(0)
            _Cols.Emp_ID = .Item("Emp_ID")
            _Cols.Descuento_ID = .Item("Descuento_ID")
            _Cols.Suc_ID = .Item("Suc_ID")
        End With
    End Sub
    ''' <summary>
    ''' Returns a constant 1. The keys of this table are the Emp_ID, Descuento_ID and Suc_ID set in
    ''' Col, not a generated identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
    ''' <summary>
    ''' Builds the grid that Save consumes: one row per branch of Param.Empresa whose Suc_CEDI
    ''' equals Param.EsCedi, joined down through Nivel1, Nivel2 and Nivel3. Each level requires an
    ''' id greater than 0, so rows with id 0 at any level are left out. Rows are ordered by company,
    ''' level names and branch name. There is no Try here, so an exception reaches the caller.
    ''' </summary>
    Protected Function Obtener_Niveles(ByVal Param As ParamFilter) As Boolean
        Dim qList As New TQuery(_Transaccion.Conexion)

        qList.Selected(New TField("A", "Emp_Id"))
        qList.Selected(New TField("A", "Emp_Nombre"))
        qList.Selected(New TField("B", "Nivel1_Id"))
        qList.Selected(New TField("B", "Nivel1_Nombre"))
        qList.Selected(New TField("C", "Nivel2_Id"))
        qList.Selected(New TField("C", "Nivel2_Nombre"))
        qList.Selected(New TField("D", "Nivel3_Id"))
        qList.Selected(New TField("D", "Nivel3_Nombre"))
        qList.Selected(New TField("E", "Suc_Id"))
        qList.Selected(New TField("E", "Suc_Nombre"))
        ' A literal False column named Activo is selected so every branch starts unchecked; the
        ' caller sets it per row before calling Save.
        qList.Selected(New TValue(False, "Activo"))

        qList.From(New TFrom("Empresa", "A", True))
        qList.From(New TFrom("Nivel1", "B", True))
        qList.From(New TFrom("Nivel2", "C", True))
        qList.From(New TFrom("Nivel3", "D", True))
        qList.From(New TFrom("Sucursal", "E", True))

        qList.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        qList.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        qList.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))
        qList.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        qList.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        qList.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))
        qList.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        qList.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        qList.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        qList.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))
        qList.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        qList.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
        qList.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
        ' The branch is matched to D on all three level ids, so each branch appears only under its
        ' own Nivel3 path.
        qList.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        qList.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        qList.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

        qList.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        qList.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        qList.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        qList.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        qList.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

        If qList.Open Then
            _Eof = (qList.RowCount <= 0)
            Clear()
            _Data.Tables.Add(qList.Data)
            ' Activo is made writable so the caller can tick branches in the loaded table.
            _Data.Tables(0).Columns("Activo").ReadOnly = False
            _MsgError = ""
            _Cols.Initialize()
            Return True
        Else
            Save_Msg(Me, qList.MSG_Error, "Obtener_Niveles")
            _MsgError = qList.MSG_Error
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns True when Col's Emp_ID and Descuento_ID are already linked to pSucId. A failed query
    ''' is thrown, caught here and also yields False, and _MsgError is not set on that path.
    ''' </summary>
    Private Function EstaDescuentoAsociadoSucursal(ByVal pSucId As Integer) As Boolean
        Try

            Dim qSelect As New TQuery(_Transaccion.Conexion)

            qSelect.Selected(New TField("A", "Descuento_Id"))
            qSelect.From(New TFrom("Descuento_Venta_Sucursal", "A", True))

            qSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qSelect.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            qSelect.Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))

            If qSelect.Open Then
                If qSelect.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New System.Exception(qSelect.MSG_Error)
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one link for pSucId using Col's keys, stamped with the current time instead of a
    ''' shared Save date; any failure ends in False with the message in _MsgError.
    ''' </summary>
    Private Function InsertarDescuentoXSucursal(ByVal pSucId As Integer) As Boolean
        Try
            Dim qInsert As New TInsert(_Transaccion.Conexion)
            qInsert.Table = "Descuento_Venta_Sucursal"

            qInsert.Into("Emp_Id", New TValue(_Cols.Emp_ID))
            qInsert.Into("Descuento_ID", New TValue(_Cols.Descuento_ID))
            qInsert.Into("Suc_Id", New TValue(pSucId))
            qInsert.Into("Descuento_Fec_Actualizacion", New TValue(Now))

            If Not qInsert.Execute Then Throw New System.Exception(qInsert.MSG_Error)

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For each link matching Col's keys and pSucId, records the row's Consecutivo with the table
    ''' name in TBitTablaBorrar, then deletes the matching links. If nothing matches, nothing is
    ''' recorded or deleted and the result is still True. One TBitTablaBorrar object is reused, with
    ''' its Col overwritten on each pass.
    ''' </summary>
    Private Function BorrarDescuentoXSucursal(ByVal pSucId As Integer) As Boolean
        Try
            Dim qBitTableBorrar As New TBitTablaBorrar(_Transaccion.Conexion)

            Dim qSelect As New TQuery(_Transaccion.Conexion)

            qSelect.Selected(New TField("Consecutivo"))
            qSelect.From(New TFrom("Descuento_Venta_Sucursal", "A", True))
            qSelect.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            qSelect.Where(New TField("Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
            qSelect.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))

            If Not qSelect.Open Then Throw New Exception(qSelect.MSG_Error)

            If qSelect.RowCount > 0 Then
                For Each dtr As DataRow In qSelect.Data.Rows
                    qBitTableBorrar.Col.Tabla_Nombre = "Descuento_Venta_Sucursal"
                    qBitTableBorrar.Col.Consecutivo = dtr.Item("Consecutivo")

                    ' Each Consecutivo is recorded before the delete runs, so a failure here
                    ' leaves the rows in place.
                    If Not qBitTableBorrar.Insert() Then Throw New Exception(qBitTableBorrar.MSG_Error)
                Next

                Dim qDelete As New TDelete(_Transaccion.Conexion)
                qDelete.Table = "Descuento_Venta_Sucursal"
                qDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
                qDelete.Where(New TField("Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_ID))
                qDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))

                If Not qDelete.Execute Then Throw New Exception(qDelete.MSG_Error)

            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
