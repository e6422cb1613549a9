''' <summary>
''' Keeps the PV_Servicio rows of one company and the links between its services and taxes in
''' PV_Servicio_Impuesto, using the connection of the transaction held by the base class. Single-row
''' work goes through _Cols: callers set Emp_Id, Servicio_Id and the other fields there, then call
''' Insert, Modify, Remove or ListKey, and ListKey fills _Cols back from the row it finds through
''' Record_Load. The list methods put their results as DataTables into the shared _Data set; some
''' call Clear() first and others add to whatever is already there. Tax links are edited by loading
''' Lista_Impuestos, changing its Asociado flags, then calling Asociar_Impuestos, which adds each
''' flagged link or deletes each unflagged one after writing a deletion log row. Every public method
''' catches exceptions and reports failure by returning False.
''' </summary>
Public Class TServicio
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record: its key fields drive the WHERE clauses of Modify, Remove, ListKey and the
    ''' tax-link methods, and Record_Load overwrites it after a successful ListKey.
    ''' </summary>
    Private _Cols As New AccesoTablas.TRegServicio

    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replacing the whole record here changes which row every later call acts on, because each
    ''' statement reads _Cols when it is built.
    ''' </summary>
    Public Property Col() As AccesoTablas.TRegServicio
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegServicio)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes _Cols as a new row; only Emp_Id is taken from the caller as key, because Servicio_Id
    ''' is generated here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Dim LvInsert As AccesoDatos.TInsert

        Try

            LvInsert = New AccesoDatos.TInsert(_Transaccion.Conexion)
            LvInsert.Table = "PV_Servicio"

            ' Emp_Id must be set before this call, since the next id is MAX(Servicio_Id)+1 within
            ' that company; the new id stays in _Cols even if the insert then fails.
            _Cols.Servicio_Id = GetNext_Identity()

            With LvInsert

                .Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
                .Into("Servicio_Id", New AccesoDatos.TValue(_Cols.Servicio_Id))
                .Into("Servicio_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
                .Into("Servicio_Donacion", New AccesoDatos.TValue(_Cols.Donacion))
                .Into("Tipo_Express", New AccesoDatos.TValue(_Cols.Express))
                .Into("Tipo_Punto_Venta", New AccesoDatos.TValue(_Cols.Punto_Venta))
                ' The update timestamp is taken from the application clock, not from the database.
                .Into("Servicio_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                ' On failure the builder's error text is both logged and kept in _MsgError, so
                ' callers can show it after a False return.
                If .Execute() Then

                    Insert = True

                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvInsert.MSG_Error, "Insert")
                    _MsgError = LvInsert.MSG_Error
                    Insert = False

                End If

            End With


        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False

        End Try

    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the row whose Emp_Id and Servicio_Id match _Cols; the key
    ''' columns themselves cannot be changed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Dim LvUpdate As AccesoDatos.TUpdate

        Try

            LvUpdate = New AccesoDatos.TUpdate(_Transaccion.Conexion)

            LvUpdate.Table = "PV_Servicio"

            With LvUpdate

                .SetValue("Servicio_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
                .SetValue("Servicio_Donacion", New AccesoDatos.TValue(_Cols.Donacion))
                .SetValue("Tipo_Express", New AccesoDatos.TValue(_Cols.Express))
                .SetValue("Tipo_Punto_Venta", New AccesoDatos.TValue(_Cols.Punto_Venta))
                .SetValue("Servicio_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                ' Both key columns are filtered, so at most the one service of that company is
                ' touched; if no row matches, the result depends only on what Execute returns.
                .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Servicio_Id))


                If .Execute() Then

                    Modify = True

                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvUpdate.MSG_Error, "Modify")
                    _MsgError = LvUpdate.MSG_Error
                    Modify = False

                End If

            End With


        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False

        End Try

    End Function

    ''' <summary>
    ''' Deletes by the same two-column key as Modify; links in PV_Servicio_Impuesto are not touched
    ''' here.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Dim LvDelete As AccesoDatos.TDelete

        Try

            LvDelete = New AccesoDatos.TDelete(_Transaccion.Conexion)
            LvDelete.Table = "PV_Servicio"

            With LvDelete

                .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Servicio_Id))

                If .Execute() Then

                    Remove = True

                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvDelete.MSG_Error, "Remove")
                    _MsgError = LvDelete.MSG_Error
                    Remove = False

                End If

            End With

        Catch ex As Exception


            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False


        End Try


    End Function

    ''' <summary>
    ''' Looks up the one service named by the key in _Cols and, when found, replaces _Data with it
    ''' and reloads _Cols from it.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Dim LvQuery As AccesoDatos.TQuery

        Try

            LvQuery = New AccesoDatos.TQuery(_Transaccion.Conexion)

            With LvQuery

                .Selected(New AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New AccesoDatos.TField("A", "Servicio_Id"))
                .Selected(New AccesoDatos.TField("A", "Servicio_Nombre"))
                .Selected(New AccesoDatos.TField("A", "Servicio_Donacion"))
                .Selected(New AccesoDatos.TField("A", "Tipo_Express"))
                .Selected(New AccesoDatos.TField("A", "Tipo_Punto_Venta"))

                .From(New AccesoDatos.TFrom("PV_Servicio", "A", True))

                .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Servicio_Id))


                ' A failed Open is treated as an error and logged, while an empty result is a
                ' normal not-found case handled below.
                If .Open() Then

                    ' Clear() must come before the table is added, because Record_Load reads table
                    ' 0 row 0 and would otherwise see an older table.
                    If .RowCount > 0 Then

                        _Eof = False

                        Clear()
                        _Data.Tables.Add(LvQuery.Data)

                        Record_Load()

                        ListKey = True

                    Else

                        ' Not found: _Eof is set, the Spanish text meaning no data is stored, and
                        ' _Cols is reset through Initialize, so the key values the caller set are
                        ' not kept after a miss.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()

                        ListKey = False

                    End If


                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvQuery.MSG_Error, "ListKey")
                    _MsgError = LvQuery.MSG_Error
                    ListKey = False

                End If

            End With


        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False

        End Try

    End Function
    ''' <summary>
    ''' Fills _Data with Id/Nombre pairs for the company in Param.Empresa, narrowed by one id or by
    ''' a set of names depending on Param.TipoFiltro; any other filter type lists every service of
    ''' the company.
    ''' </summary>
    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean

        Dim LvQuery As AccesoDatos.TQuery

        Try

            LvQuery = New AccesoDatos.TQuery(_Transaccion.Conexion)

            With LvQuery

                .Selected(New AccesoDatos.TField("A", "Servicio_Id", "Id"))
                .Selected(New AccesoDatos.TField("A", "Servicio_Nombre", "Nombre"))

                .From(New AccesoDatos.TFrom("PV_Servicio", "A", True))


                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))

                If Param.TipoFiltro = AccesoTablas.TParam.Id Then

                    .Where(New AccesoDatos.TField("A", "Servicio_ID"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))

                ElseIf Param.TipoFiltro = AccesoTablas.TParam.Nombre Then

                    ' The name filter is an IN test against the set built from Param.Nombre, so
                    ' names must match exactly; there is no partial matching.
                    .Where(New AccesoDatos.TField("A", "Servicio_Nombre"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(Param.Nombre))

                End If


                ' Unlike ListKey, an empty result still returns True; callers tell empty from
                ' found through _Eof.
                If .Open Then

                    _Eof = .RowCount <= 0
                    Clear()

                    _Data.Tables.Add(LvQuery.Data)

                    _MsgError = ""
                    ' _Cols is reset because a list does not select one current record.
                    _Cols.Initialize()

                    List = True

                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvQuery.MSG_Error, "List")
                    _MsgError = LvQuery.MSG_Error
                    List = False

                End If

            End With


        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False

        End Try

    End Function

    ''' <summary>
    ''' Fills _Data with two tables. "Servicio" holds the company's services. "Servicio_Impuesto"
    ''' holds their taxes that apply to sales at branch pSuc_id, less those the customer or its type
    ''' is exempt from, with the percentage given twice and the exemption set to 0. Services whose
    ''' linked taxes all lack such a branch row are removed from the first table.
    ''' </summary>
    Public Function ListaImpuesto(pEmp_id As Integer, pSuc_id As Integer, pCliente_id As Integer) As Boolean

        Dim LvQuery As AccesoDatos.TQuery
        Dim LvSum As AccesoDatos.TSum
        Dim LvJoin As AccesoDatos.TJoin

        Try

            LvQuery = New AccesoDatos.TQuery(_Transaccion.Conexion)
            ' SUM(ISNULL(B.Impuesto_Id, 0)) aliased Impuesto_Id: a service with no linked tax gets
            ' 0 through the left join, so a value above 0 marks a service with at least one link,
            ' given positive tax ids.
            LvSum = New AccesoDatos.TSum(New AccesoDatos.TIsNull(New AccesoDatos.TField("B", "Impuesto_Id"), New AccesoDatos.TValue(0)), "Impuesto_Id")
            ' Left join, so services without any row in PV_Servicio_Impuesto still appear in the
            ' first table.
            LvJoin = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "PV_Servicio_Impuesto", "B", True)


            LvJoin.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            LvJoin.Where(New AccesoDatos.TField("A", "Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Servicio_Id"))

            With LvQuery

                .Selected(New AccesoDatos.TField("A", "Servicio_Id", "Id"))
                .Selected(New AccesoDatos.TField("A", "Servicio_Nombre", "Nombre"))
                .Selected(New AccesoDatos.TField("A", "Tipo_Express"))
                .Selected(New AccesoDatos.TField("A", "Tipo_Punto_Venta"))
                .Selected(New AccesoDatos.TField("A", "Tipo_Express"))
                .Selected(New AccesoDatos.TField("A", "Tipo_Punto_Venta"))
                .Selected(LvSum)
                .From(New AccesoDatos.TFrom("PV_Servicio", "A", True))

                .From(LvJoin)
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmp_id))

                ' If this Open fails the method returns False before the detail query, leaving
                ' _Data as it was.
                If .Open Then

                    _Eof = .RowCount <= 0

                    Clear()

                    ' The table is only named and kept in LvQuery here; it is added to _Data after
                    ' the detail query has pruned it.
                    LvQuery.Data.TableName = "Servicio"

                    _MsgError = ""
                    _Cols.Initialize()

                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvQuery.MSG_Error, "ListaImpuesto")
                    _MsgError = LvQuery.MSG_Error

                    Return False

                End If

            End With

            ' Both exists clauses are built against the detail query's alias B, so they only work
            ' when attached to LvQueryDetalle.
            Dim LvQueryDetalle As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim LvNotExists As New AccesoDatos.TExists(_Transaccion.Conexion)
            Dim LvNotExists2 As New AccesoDatos.TExists(_Transaccion.Conexion)

            Dim LvCliente As AccesoTablas.TRegCliente = Nothing
            Dim LvTCliente As New TCliente(_Transaccion.Conexion)

            LvTCliente.Col.Emp_Id = pEmp_id
            LvTCliente.Col.Cliente_Id = pCliente_id

            ' The customer record is needed only for its Tipo_Id in the type-exemption test below.
            If LvTCliente.ListKey Then
                LvCliente = LvTCliente.Col
            End If


            Dim LvTabla As New DataTable("Impuestos")
            With LvTabla
                .Columns.Add("Impuesto_Id")
                .Columns.Add("Impuesto_Porcentaje")
            End With

            'Crear tabla de detalle
            LvNotExists.NotExits = True
            LvNotExists2.NotExits = True

            With LvQueryDetalle

                .Selected(New AccesoDatos.TField("A", "Servicio_ID"))
                .Selected(New AccesoDatos.TField("A", "Impuesto_Id"))
                .Selected(New AccesoDatos.TField("B", "Impuesto_Porcentaje", "Impuesto_Monto"))
                .Selected(New AccesoDatos.TField("B", "Impuesto_Porcentaje", "Impuesto_Porc_Original"))
                ' Exemption is a constant 0 column, and the branch percentage is returned twice,
                ' as Impuesto_Monto and Impuesto_Porc_Original.
                .Selected(New AccesoDatos.TValue(0, "Impuesto_Porc_Exoneracion"))
                .From(New AccesoDatos.TFrom("Pv_Servicio_Impuesto", "A", True))
                .From(New AccesoDatos.TFrom("Impuesto_Sucursal", "B", True))

                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmp_id))
                ' Links with tax id 0 are left out of the detail rows.
                .Where(New AccesoDatos.TField("A", "Impuesto_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("B", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_id"))
                .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pSuc_id))
                .Where(New AccesoDatos.TField("B", "Impuesto_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Impuesto_id"))
                ' Only tax rows of branch pSuc_id that are flagged as applying to sales count; a
                ' link whose tax has no such row yields no detail row.
                .Where(New AccesoDatos.TField("B", "Impuesto_Aplica_Venta"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))


                'Crear LvNotExists
                LvNotExists.From(New AccesoDatos.TFrom("Impuesto_Exento_Cliente", "E", True))
                ' NOT EXISTS on the customer exemption table: a tax disappears from the detail
                ' when a row exists for this company, tax and pCliente_id.
                LvNotExists.Where(New AccesoDatos.TField("E", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_id"))
                LvNotExists.Where(New AccesoDatos.TField("E", "Impuesto_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Impuesto_id"))
                LvNotExists.Where(New AccesoDatos.TField("E", "Cliente_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pCliente_id))
                'Crear LvNotExists 2
                LvNotExists2.From(New AccesoDatos.TFrom("Impuesto_Exento_Tipo_Cliente", "F", True))
                LvNotExists2.Where(New AccesoDatos.TField("F", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_id"))
                LvNotExists2.Where(New AccesoDatos.TField("F", "Impuesto_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Impuesto_id"))

                ' Both branches read Tipo_Id from the same record object; when the customer lookup
                ' fails, the value is whatever TCliente left in Col.
                If Not IsNothing(LvCliente) Then
                    LvNotExists2.Where(New AccesoDatos.TField("F", "Tipo_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(LvCliente.Tipo_Id))
                Else
                    LvNotExists2.Where(New AccesoDatos.TField("F", "Tipo_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(LvTCliente.Col.Tipo_Id))
                End If

                If .Open Then

                    ' With no detail rows at all, the pruning below is skipped, so no service is
                    ' removed from the first table.
                    If .RowCount > 0 Then

                        'remover de la tabla principal los que están asociados en el registro
                        Dim LvAsoc As String = ""
                        Dim LvFila As Integer = 0
                        ' LvFila counts positions in the first table, so the list collects row
                        ' indexes, not service ids.
                        For Each LvRow As DataRow In LvQuery.Data.Rows

                            Dim LvLista() As DataRow = Nothing

                            ' Only services with linked taxes are checked; services with none (sum
                            ' 0) are kept as they are.
                            If LvRow.Item("Impuesto_Id") > 0 Then
                                ' DataTable.Select with the filter Servicio_Id = <Id> finds this
                                ' service's detail rows; none means every linked tax lacked a sale
                                ' row at the branch.
                                LvLista = LvQueryDetalle.Data.Select("Servicio_Id = " & LvRow.Item("Id"))

                                If LvLista.Length = 0 Then
                                    ' Indexes are prepended, so the list ends up in descending
                                    ' order: rows 0 and 2 give "2,0," and then "2,0" once the
                                    ' trailing comma is cut.
                                    LvAsoc = LvFila.ToString & "," & LvAsoc
                                End If

                            End If

                            LvFila += 1
                        Next

                        If LvAsoc.Length > 0 Then

                            LvAsoc = LvAsoc.Substring(0, LvAsoc.Length - 1)
                            Dim LvFilaBorrar() As String = LvAsoc.Split(",")

                            For Each Lvrow As String In LvFilaBorrar
                                ' Removing from the highest index down keeps the lower indexes
                                ' valid; removing row 0 first would shift row 2 to position 1 and
                                ' delete the wrong row.
                                LvQuery.Data.Rows.RemoveAt(Lvrow)
                            Next
                        End If

                    End If

                    ' The exemptions are added only after the pruning, so a service is not
                    ' dropped because the customer is exempt from its taxes.
                    .AndExits(LvNotExists)
                    .AndExits(LvNotExists2)
                    If Not .Open Then Return False
                    If .RowCount > 0 Then LvQueryDetalle.Data.TableName = "Servicio_Impuesto"

                    ' Copies are added, so the tables in _Data are independent of the DataTables
                    ' owned by the two query objects.
                    _Data.Tables.Add(LvQuery.Data.Copy())
                    _Data.Tables.Add(LvQueryDetalle.Data.Copy())

                Else
                    Return False
                End If

                LvQueryDetalle = Nothing

            End With

            ListaImpuesto = True

        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ListaImpuesto = False

        End Try

    End Function

    ''' <summary>
    ''' Puts into _Data one row per service and per linked tax, with the tax percentage for
    ''' Param.Sucursal, or 0 when the customer is exempt from it or the tax has no row at that
    ''' branch.
    ''' </summary>
    Public Function ListaConImpuesto(Param As AccesoTablas.ParamFilter) As Boolean

        Dim LvQuery As AccesoDatos.TQuery
        Dim LvCase As AccesoDatos.TCase

        Try

            'Crear LvNotExists
            Dim Lvnot_exists As New AccesoDatos.TExists(_Transaccion.Conexion)
            Dim Lvnot_exists2 As New AccesoDatos.TExists(_Transaccion.Conexion)
            Dim LvCliente As AccesoTablas.TRegCliente = Nothing
            Dim LvTCliente As New TCliente(_Transaccion.Conexion)

            'Buscando tipo de cliente asociado
            LvTCliente.Col.Emp_Id = Param.Empresa
            ' The customer record is read only for its Tipo_Id, used in the fourth join.
            LvTCliente.Col.Cliente_Id = Param.Cliente
            If LvTCliente.ListKey Then
                LvCliente = LvTCliente.Col
            End If

            Lvnot_exists.NotExits = True
            Lvnot_exists2.NotExits = True

            ' All four joins are left joins, so a service with no linked tax still yields one row,
            ' and a service with several linked taxes yields several rows with the same Id.
            Dim LvJoin As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "PV_Servicio_Impuesto", "B", True)
            LvJoin.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            LvJoin.Where(New AccesoDatos.TField("B", "Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Servicio_Id"))

            ' The branch is part of the join condition rather than the WHERE clause, so a tax
            ' missing at the branch keeps its row with null C columns.
            Dim LvJoin2 As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Impuesto_Sucursal", "C", True)
            LvJoin2.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
            LvJoin2.Where(New AccesoDatos.TField("B", "Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Impuesto_Id"))
            LvJoin2.Where(New AccesoDatos.TField("C", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Sucursal))

            ' Matches a customer exemption for the joined tax; a match makes E.Cliente_Id
            ' non-null.
            Dim LvJoin3 As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Impuesto_Exento_Cliente", "E", True)
            LvJoin3.Where(New AccesoDatos.TField("C", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
            LvJoin3.Where(New AccesoDatos.TField("C", "Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Impuesto_Id"))
            LvJoin3.Where(New AccesoDatos.TField("E", "Cliente_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Cliente))

            ' This join is keyed on E's columns, so F rows can only match where a customer
            ' exemption row was found.
            Dim LvJoin4 As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Impuesto_Exento_Tipo_Cliente", "F", True)
            LvJoin4.Where(New AccesoDatos.TField("F", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
            LvJoin4.Where(New AccesoDatos.TField("F", "Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Impuesto_Id"))

            If Not IsNothing(LvCliente) Then
                LvJoin4.Where(New AccesoDatos.TField("F", "Tipo_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(LvCliente.Tipo_Id))
            Else
                LvJoin4.Where(New AccesoDatos.TField("F", "Tipo_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(LvTCliente.Col.Tipo_Id))
            End If


            ' A null branch percentage, from a tax missing at the branch or a service with no tax,
            ' becomes 0.
            Dim LvIsNull As New AccesoDatos.TIsNull(New AccesoDatos.TField("C", "Impuesto_Porcentaje"), New AccesoDatos.TValue(0))
            ' CASE ISNULL(E.Cliente_ID, 0) WHEN 0 THEN branch percentage ELSE 0 AS Impuesto. No
            ' exemption and a branch rate of 13 gives 13; an exemption found gives 0.
            LvCase = New AccesoDatos.TCase(New AccesoDatos.TIsNull(New AccesoDatos.TField("E", "Cliente_ID"), New AccesoDatos.TValue(0)), New AccesoDatos.TValue(0), "Impuesto")

            LvCase.AddWhen(New AccesoDatos.TValue(0), LvIsNull)

            'Buscar impuestos Asociados al servicio
            LvQuery = New AccesoDatos.TQuery(_Transaccion.Conexion)

            With LvQuery

                .Selected(New AccesoDatos.TField("A", "Servicio_Id", "Id"))
                .Selected(New AccesoDatos.TField("A", "Servicio_Nombre", "Nombre"))
                .Selected(LvCase)

                .From(New AccesoDatos.TFrom("PV_Servicio", "A", True))
                .From(LvJoin)
                .From(LvJoin2)
                .From(LvJoin3)
                .From(LvJoin4)

                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))

                If .Open Then

                    ' An empty result still returns True; _Eof marks the empty case.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(LvQuery.Data)

                    _MsgError = ""
                    _Cols.Initialize()

                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvQuery.MSG_Error, "ListaConImpuesto")
                    _MsgError = LvQuery.MSG_Error

                    Return False

                End If

            End With

            ListaConImpuesto = True

        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListaConImpuesto = False

        End Try

    End Function

    ''' <summary>
    ''' Adds to _Data a row for every tax of the company in _Cols.Emp_Id, with Asociado 1 when it is
    ''' linked to _Cols.Servicio_Id and 0 when not; Clear() is not called first.
    ''' </summary>
    Public Function Lista_Impuestos() As Boolean

        Try

            ' CASE ISNULL(B.Servicio_Id, 0) WHEN 0 THEN 0 ELSE 1: a missing link, seen as a null
            ' from the left join, becomes 0, and any link becomes 1.
            Dim LvCase As New AccesoDatos.TCase(New AccesoDatos.TIsNull(New AccesoDatos.TField("B", "Servicio_Id"), New AccesoDatos.TValue(0)), New AccesoDatos.TValue(1), "Asociado")

            LvCase.AddWhen(New AccesoDatos.TValue(0), New AccesoDatos.TValue(0))

            Dim LvJoin As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "PV_Servicio_Impuesto", "B", True)

            ' Servicio_Id sits in the join condition, not in the WHERE clause, so every tax is
            ' still listed and only the link lookup is narrowed to this service.
            LvJoin.Where(New AccesoDatos.TField("B", "Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Servicio_Id))
            LvJoin.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            LvJoin.Where(New AccesoDatos.TField("B", "Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Impuesto_Id"))

            Dim LvQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            LvQuery.Selected(New AccesoDatos.TField("A", "Impuesto_Id", "Id"))
            LvQuery.Selected(New AccesoDatos.TField("A", "Impuesto_Nombre", "Nombre"))
            LvQuery.Selected(LvCase)
            LvQuery.Selected(New AccesoDatos.TField("A", "Impuesto_Porcentaje", "Porcentaje"))

            LvQuery.From(New AccesoDatos.TFrom("Impuesto", "A", True))
            LvQuery.From(LvJoin)

            LvQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))


            If LvQuery.Open Then
                ' Asociar_Impuestos later reads _Data.Tables(0), so this is the table it works on
                ' only when _Data held no table before this call.
                _Data.Tables.Add(LvQuery.Data)

                Lista_Impuestos = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvQuery.MSG_Error, "Lista_Impuestos")
                _MsgError = LvQuery.MSG_Error
                Lista_Impuestos = False
            End If


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista_Impuestos = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the service in _Cols has at least one row in PV_Servicio_Impuesto,
    ''' whatever the tax id.
    ''' </summary>
    Public Function Existen_Impuestos_Asociados() As Boolean

        Try

            Dim LvQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            LvQuery.Selected(New AccesoDatos.TField("A", "Impuesto_Id", "Id"))

            LvQuery.From(New AccesoDatos.TFrom("PV_Servicio_Impuesto", "A", True))

            LvQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            LvQuery.Where(New AccesoDatos.TField("A", "Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Servicio_Id))


            If LvQuery.Open Then
                ' With zero rows nothing is assigned, so the function returns its default False,
                ' the same value as a failed query.
                If LvQuery.Data.Rows.Count >= 1 Then
                    Existen_Impuestos_Asociados = True
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvQuery.MSG_Error, "Lista_Impuestos")
                _MsgError = LvQuery.MSG_Error
                Existen_Impuestos_Asociados = False
            End If


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Existen_Impuestos_Asociados = False
        End Try
    End Function

    ''' <summary>
    ''' Syncs the links of the service in _Cols with the Asociado flags in _Data table 0, as loaded
    ''' by Lista_Impuestos and then edited by the caller.
    ''' </summary>
    Public Function Asociar_Impuestos() As Boolean

        Try

            Dim LvRow As DataRow = Nothing

            For Each LvRow In _Data.Tables(0).Rows
                ' CBool accepts the 1/0 values from the CASE column; any non-zero value adds the
                ' link and zero removes it.
                If CBool(LvRow.Item("Asociado")) Then
                    ' Agregar_Impuesto skips ids that are already linked, and Eliminar_Impuesto on
                    ' an unlinked id has no link row to delete, so unchanged flags leave the links
                    ' as they were.
                    Agregar_Impuesto(LvRow.Item("Id"))
                Else
                    Eliminar_Impuesto(LvRow.Item("Id"))
                End If
            Next

            Asociar_Impuestos = True
        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Asociar_Impuestos = False
        End Try
    End Function

    ''' <summary>
    ''' Adds to _Data a table of all services of the company in _Cols.Emp_Id, with the summed tax
    ''' percentage in Porc; Clear() is not called first.
    ''' </summary>
    Public Function Lista_Cobrar() As Boolean

        Try


            'Seleccionar todos los servicios
            Dim LvQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            LvQuery.Selected(New AccesoDatos.TField("A", "Servicio_Id", "Id"))
            LvQuery.Selected(New AccesoDatos.TField("A", "Servicio_Nombre", "Nombre"))
            ' Monto, Porc, Impuesto and Total start as constant 0 columns; only Porc is filled
            ' below, the others stay 0 here.
            LvQuery.Selected(New AccesoDatos.TValue(0, "Monto"))
            LvQuery.Selected(New AccesoDatos.TValue(0, "Porc"))
            LvQuery.Selected(New AccesoDatos.TValue(0, "Impuesto"))
            LvQuery.Selected(New AccesoDatos.TValue(0, "Total"))

            LvQuery.From(New AccesoDatos.TFrom("PV_Servicio", "A", True))
            LvQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))


            If LvQuery.Open Then

                _Data.Tables.Add(LvQuery.Data)
                ' The rate summed here is Impuesto.Impuesto_Porcentaje, the company-level rate,
                ' not the branch rate used by ListaImpuesto and ListaConImpuesto.
                Dim LvSum As New AccesoDatos.TSum(New AccesoDatos.TField("B", "Impuesto_Porcentaje"), "Porc")
                Dim LvQuerySum As New AccesoDatos.TQuery(_Transaccion.Conexion)

                LvQuerySum.Selected(New AccesoDatos.TField("A", "Servicio_Id"))
                LvQuerySum.Selected(LvSum)

                ' An inner join between the two tables, so links whose tax has no Impuesto row add
                ' nothing to the sum.
                LvQuerySum.From(New AccesoDatos.TFrom("pv_servicio_impuesto", "A", True))
                LvQuerySum.From(New AccesoDatos.TFrom("Impuesto", "B", True))

                LvQuerySum.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                LvQuerySum.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
                LvQuerySum.Where(New AccesoDatos.TField("B", "Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Impuesto_Id"))

                If LvQuerySum.Open Then

                    For Each LvD As DataRow In LvQuerySum.Data.Rows

                        ' The loop reads _Data.Tables(0), so the services table filled just above
                        ' is the one updated only when _Data was empty before this call.
                        For Each LvDTable As DataRow In _Data.Tables(0).Rows

                            ' The first service row with the same id takes the value; a sum row
                            ' for service 3 with Porc 15 writes 15 into the service row whose Id
                            ' is 3, and services with no links keep 0.
                            If LvD.Item("Servicio_Id") = LvDTable.Item("Id") Then
                                LvDTable.Item("Porc") = LvD.Item("Porc")
                                Exit For
                            End If

                        Next

                    Next

                    Lista_Cobrar = True

                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvQuerySum.MSG_Error, "Lista_Cobrar")
                    _MsgError = LvQuerySum.MSG_Error
                    Lista_Cobrar = False

                End If


            Else

                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LvQuery.MSG_Error, "Lista_Cobrar")
                _MsgError = LvQuery.MSG_Error
                Lista_Cobrar = False

            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista_Cobrar = False
        End Try


    End Function

    ''' <summary>
    ''' Copies table 0 row 0 of _Data into _Cols; ListKey calls it only after Clear() and after
    ''' checking RowCount &gt; 0, so that row exists and is the one found.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Fields not read from the row below keep their Initialize values rather than those of the
        ' previous record.
        Me._Cols.Initialize()

        Dim LvRow As DataRow = Me._Data.Tables(0).Rows(0)

        Me._Cols.Emp_Id = LvRow.Item("Emp_Id")
        Me._Cols.Servicio_Id = LvRow.Item("Servicio_Id")
        Me._Cols.Nombre = LvRow.Item("Servicio_Nombre")
        Me._Cols.Donacion = LvRow.Item("Servicio_Donacion")
        Me._Cols.Express = LvRow.Item("Tipo_Express")
        Me._Cols.Punto_Venta = LvRow.Item("Tipo_Punto_Venta")

        LvRow = Nothing
    End Sub

    ''' <summary>
    ''' Next service id for the company in _Cols.Emp_Id, computed as MAX(Servicio_Id)+1; for
    ''' example, a maximum of 7 gives 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim LvSql As New AccesoDatos.TQuery(_Transaccion.Conexion)

        LvSql.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Servicio_Id"), "Maximo"))
        LvSql.From(New AccesoDatos.TFrom("PV_Servicio", "A", True))

        LvSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))


        If LvSql.Open() Then		'Sino inserto un registro en la consulta maximo retorna null

            If IsDBNull(LvSql.Data.Rows(0).Item("Maximo")) Then

                Return 1

            Else

                ' The maximum comes back from the query untyped, and the + 1 is done on that value
                ' before it is returned as Long.
                Return LvSql.Data.Rows(0).Item("Maximo") + 1

            End If

        Else


            ' A failed query is not reported and also yields 1, the same as a company with no
            ' services.
            Return 1

        End If

    End Function

    ''' <summary>
    ''' Deletes one service-tax link of the service in _Cols, after writing a row to the deletion
    ''' log.
    ''' </summary>
    Private Function Eliminar_Impuesto(ByVal pImpuesto_Id As Integer) As Boolean

        'insertar bitacora tabla
        With New AccesoDatos.TInsert(_Transaccion.Conexion)
            .Table = "Bit_Tabla_Borrar"
            .Into("Tabla_Nombre", New AccesoDatos.TValue("PV_Servicio_Impuesto"))
            ' Consecutivo is a column reference read from the PV_Servicio_Impuesto rows chosen by
            ' the From and Where below, so the log keeps the id of the link being deleted.
            .Into("Consecutivo", New AccesoDatos.TField("Consecutivo"))
            .Into("Tabla_Fec_Borra", New AccesoDatos.TValue(Now))

            ' The log insert reads the link row, so it has to run before the delete; in the other
            ' order there would be nothing left to copy.
            .From(New AccesoDatos.TFrom("PV_Servicio_Impuesto", True))

            .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            .Where(New AccesoDatos.TField("Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Servicio_Id))
            .Where(New AccesoDatos.TField("Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pImpuesto_Id))

            ' A failed log insert throws instead of returning False, which stops the delete and
            ' ends Asociar_Impuestos in its Catch.
            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If

        End With
        'Eliminar
        With New AccesoDatos.TDelete(_Transaccion.Conexion)
            .Table = "PV_Servicio_Impuesto"
            .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            .Where(New AccesoDatos.TField("Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Servicio_Id))
            .Where(New AccesoDatos.TField("Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pImpuesto_Id))

            If .Execute Then
                Eliminar_Impuesto = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Eliminar_Impuesto")
                _MsgError = .MSG_Error
                Eliminar_Impuesto = False
            End If


        End With

    End Function

    ''' <summary>
    ''' Links pImpuesto_Id to the service in _Cols unless that link already exists.
    ''' </summary>
    Private Function Agregar_Impuesto(ByVal pImpuesto_Id As Integer) As Boolean

        ' When the link already exists, nothing is inserted and the function returns its default
        ' False.
        If Not Impuesto_Asociado(pImpuesto_Id) Then
            With New AccesoDatos.TInsert(_Transaccion.Conexion)

                .Table = "PV_Servicio_Impuesto"

                .Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
                .Into("Servicio_Id", New AccesoDatos.TValue(_Cols.Servicio_Id))
                .Into("Impuesto_Id", New AccesoDatos.TValue(pImpuesto_Id))
                .Into("SI_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                If .Execute Then
                    Agregar_Impuesto = True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Agregar_Impuesto")
                    _MsgError = .MSG_Error
                    Agregar_Impuesto = False
                End If
            End With

        End If


    End Function

    ''' <summary>
    ''' Tells whether the service in _Cols is already linked to pImpuesto_Id.
    ''' </summary>
    Private Function Impuesto_Asociado(ByVal pImpuesto_Id As Integer) As Boolean

        Dim LvQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

        LvQuery.Selected(New AccesoDatos.TField("Impuesto_Id"))

        LvQuery.From(New AccesoDatos.TFrom("PV_Servicio_Impuesto", True))

        LvQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
        LvQuery.Where(New AccesoDatos.TField("Servicio_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Servicio_Id))
        LvQuery.Where(New AccesoDatos.TField("Impuesto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pImpuesto_Id))

        ' A failed Open leaves the result at its default False, so Agregar_Impuesto then goes on
        ' to try the insert.
        If LvQuery.Open Then

            Impuesto_Asociado = LvQuery.RowCount > 0

        End If

    End Function

End Class
