' Manages rows of the Descuento_Venta_Cliente table that link a sales discount to a company's
' customers, along with helper routines that write the discount's article rows and header date.
' The current record lives in _Cols, and its Emp_Id and Descuento_Id serve as keys for single
' inserts, identity lookups and the article helpers, so they must be set before those calls. The
' customer wizard runs through Ejecutar_Clientes_Wizard. It opens a transaction, clears the
' discount's existing customer rows through Delete_Clientes_Wizard, then bulk-inserts the chosen
' customers through Insert_Clientes_Wizard. Failures return False or Nothing and leave the text in
' _MsgError, which callers rethrow so that one rollback covers the whole run.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas.TFactory
Imports System.Linq


Public Class TDescuentoVentaCliente
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. GetNext_Identity and every article helper read its Emp_Id and Descuento_Id
    ''' as query keys, and Record_Load overwrites it.
    ''' </summary>
    Private _Cols As TRegDescuentoVentaCliente

    ''' <summary>
    ''' Audit log, created anew only when Remove_Articulo_Menudeo finds an article row to delete.
    ''' </summary>
    Private _Bitacora As TBitacoraSQL


    ''' <summary>
    ''' Starts with an empty record so that Col is not Nothing right after construction.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegDescuentoVentaCliente
    End Sub

    Public Property Col() As TRegDescuentoVentaCliente
        Get
            Return Me._Cols
        End Get
        Set(value As TRegDescuentoVentaCliente)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the next Descuento_Id from GetNext_Identity, which filters by the Emp_Id already in
    ''' _Cols, so Emp_Id must be set first. The new id is written back into _Cols and inserted with
    ''' the current time; if the company's highest id is 12, the row gets 13. A failed identity
    ''' query throws, is caught below, and yields False with the error in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim MyUpd As New TInsert(Me._Transaccion.Conexion)

            With Me._Cols
                .Descuento_Id = CInt(GetNext_Identity())
                MyUpd.Table = "Descuento_Venta_Cliente"
                MyUpd.Into("Emp_Id", New TValue(.Emp_Id))
                MyUpd.Into("Descuento_Id", New TValue(.Descuento_Id))
                MyUpd.Into("Cliente_Id", New TValue(.Cliente_Id))
                MyUpd.Into("Descuento_Fec_Actualizacion", New TValue(Now))
                If MyUpd.Execute Then
                    Return True
                Else
                    Save_Msg(Me, MyUpd.MSG_Error, "Insert")
                    _MsgError = MyUpd.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a subquery of the company's customers and inserts one row per result under discount
    ''' Param.DocId, all in a single INSERT ... SELECT statement. It runs on the current connection
    ''' and neither opens nor commits a transaction. Existing rows for the discount are not removed
    ''' here, which is why Ejecutar_Clientes_Wizard runs Delete_Clientes_Wizard first.
    ''' </summary>
    Function Insert_Clientes_Wizard(ByVal Param As ParamFilter) As Boolean
        Dim bRes As Boolean = True
        Try

            Dim MySel As New TQuery(Me._Transaccion.Conexion)

            With MySel
                .Selected(New TField("A", "Cliente_Id", "Id"))  'Definiendo que columnas traer
                .Selected(New TField("A", "Cliente_Nombre", "Nombre"))  'Definiendo que columnas traer
                .From(New TFrom("Cliente", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))

                If Param.Clientes <> "Todos" Then
                    .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(Param.Clientes))
                Else
                    .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.diferente, New TValue(0))
                End If


                ' A non-empty Filtro restricts the customers to the listed type ids.
                If Param.Filtro <> String.Empty Then

                    .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.En, New TConjunto(Param.Filtro))

                Else
                    .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.diferente, New TValue(Param.Filtro))

                End If

            End With

            Dim MyIns As New TInsert(Me._Transaccion.Conexion)

            With MyIns

                .Table = "Descuento_Venta_Cliente"
                ' Rows come from the subquery aliased tmp, so Cliente_Id is taken from its Id
                ' column. The company, discount and date are the same constants for every inserted
                ' row.
                .From(New TFrom(MySel, "tmp"))
                .Into("Emp_Id", New TValue(Param.Empresa))
                .Into("Descuento_Id", New TValue(Param.DocId))
                .Into("Cliente_Id", New TField("tmp", "Id"))
                .Into("Descuento_Fec_Actualizacion", New TValue(Now))
                ' Throwing sends the error to the catch, which logs it once and turns it into a
                ' False result.
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If


            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            bRes = False
        End Try
        Return bRes
    End Function


    ''' <summary>
    ''' Returns the customer and discount ids linked to one discount of one company. An empty list
    ''' means the query ran but found no rows. Nothing means the query failed or threw, with the
    ''' reason left in _MsgError.
    ''' </summary>
    Public Function Lista_Clientes_Wizard(pEmp_Id As Integer, pDesc_Id As Integer) As List(Of TRegDescuentoVentaCliente)
        Dim bRes As Boolean = True
        Try
            Dim _List As New List(Of TRegDescuentoVentaCliente)

            Dim MySql As New TQuery(_Transaccion.Conexion)
            With MySql
                .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
                .Selected(New TField("A", "Descuento_Id", "Descuento_Id"))

                .From(New TFrom("Descuento_Venta_Cliente", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.igual, New TValue(pDesc_Id))
            End With

            If (MySql.Open()) Then
                If (MySql.RowCount > 0) Then
                    ' Each row is mapped by column name. CInt throws on a null id, which lands in
                    ' the catch and yields Nothing.
                    _List = (From r In MySql.Data.Rows.Cast(Of Object)()
                            Select New TRegDescuentoVentaCliente() With _
                            {
                                .Cliente_Id = CInt(r("Cliente_Id")),
                                .Descuento_Id = CInt(r("Descuento_Id"))
                            }).ToList()
                End If
            Else
                Save_Msg(Me, MySql.MSG_Error, "Lista_Clientes_Wizard")
                _MsgError = MySql.MSG_Error
                _List = Nothing
            End If

            Return _List
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes every customer row of the given discount on the caller's connection. On failure it
    ''' returns False with _MsgError set, and rolling back is left to the caller.
    ''' </summary>
    Public Function Delete_Clientes_Wizard(pEmp_Id As Integer, pDescuento As Integer) As Boolean
        Dim bRes As Boolean = True
        Try

            ' La transaccion comenzo en la funcion que llamo a esta

            Dim MyDel As New TDelete(Me._Transaccion.Conexion)

            With MyDel
                .Table = "Descuento_Venta_Cliente"

                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
                .Where(New TField("Descuento_Id"), OperadoresFiltros.igual, New TValue(pDescuento))


                ' Esta función NO ejecuta la transaccion
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If


            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Delete_Clientes_Wizard")
            _MsgError = ex.Message
            bRes = False
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Used by the MASIVO branch. It delegates to Insert_Clientes_Wizard with the same parameters,
    ''' so its result and _MsgError come from there.
    ''' </summary>
    Function Clientes_Wizard_X_Tipo(ByVal pParam As ParamFilter) As Boolean
        Dim bRes As Boolean = True
        Try

            Dim _Clientes As New TCliente(Me._Transaccion.Conexion)


            bRes = Insert_Clientes_Wizard(pParam)

        Catch ex As Exception
            _MsgError = ex.Message
            bRes = False
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Replaces a discount's customer list as one unit: the transaction opens, old rows are
    ''' deleted, then new ones are inserted according to pTipo. Any helper failure is rethrown with
    ''' its _MsgError so the catch rolls back both the delete and the insert. A pTipo other than
    ''' SELECCIONADOS or MASIVO only deletes and commits, leaving the discount with no customer
    ''' rows.
    ''' </summary>
    Public Function Ejecutar_Clientes_Wizard(ByVal pParam As ParamFilter, ByVal pTipo As String) As Boolean
        Try
            Me._Transaccion.BeginTransaction()

            If Not Delete_Clientes_Wizard(pParam.Empresa, pParam.DocId) Then
                Throw New Exception(Me._MsgError)
            End If

            If pTipo = "SELECCIONADOS" Then
                If Not Insert_Clientes_Wizard(pParam) Then
                    Throw New Exception(Me._MsgError)
                End If

            ElseIf pTipo = "MASIVO" Then

                If Not Clientes_Wizard_X_Tipo(pParam) Then
                    Throw New Exception(Me._MsgError)
                End If

            End If
            ' Commit is reached only when the delete and any chosen insert have both succeeded.
            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            Me._Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Ejecutar_Clientes_Wizard")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the child article code of a parent article and deletes that child's row from the
    ''' discount's article list, using keys from _Cols. Only the first matching row is used. With no
    ''' match, nothing is deleted and True is returned.
    ''' </summary>
    Private Function Remove_Articulo_Menudeo(ByVal pArticulo_Padre As String) As Boolean

        Try

            Dim MyQuery As New TQuery(Me._Transaccion.Conexion)

            With MyQuery
                .Selected(New TField("Articulo_Codigo_Hijo"))
                .From(New TFrom("Articulo", True))


                .Where(New TField("Emp_ID"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("Articulo_ID"), OperadoresFiltros.igual, New TValue(pArticulo_Padre))

                If (MyQuery.Open) Then
                    If (MyQuery.RowCount > 0) Then
                        Dim MyModify As New TDelete(Me._Transaccion.Conexion)
                        ' The log is filled only after a successful delete and records the
                        ' executed SQL under this class's name.
                        _Bitacora = New TBitacoraSQL
                        _Bitacora.Concepto = Me.GetType.Name

                        MyModify.Table = "Descuento_Venta_Articulo"
                        MyModify.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_Id))
                        MyModify.Where(New TField("Descuento_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Descuento_Id))

                        MyModify.Where(New TField("Articulo_Id"), OperadoresFiltros.igual, New TValue(MyQuery.Data.Rows(0)("Articulo_Codigo_Hijo")))

                        If Not MyModify.Execute Then
                            Me._MsgError = MyModify.MSG_Error
                            Return False
                        End If

                        _Bitacora.Add("Descuento_Venta_Articulo", MyModify.SQL, Me._Cols.Emp_Id, 0, 0, 0, "")
                        _Bitacora.Guardar()
                    End If
                Else
                    Me._MsgError = MyQuery.MSG_Error
                    Return False
                End If

            End With

            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Mirrors Remove_Articulo_Menudeo: it finds the parent's child code and inserts that article
    ''' into the discount's article list with the given date and no percentage column. It returns
    ''' True without inserting when the parent article has no row.
    ''' </summary>
    Private Function Salvar_Articulo_Menudeo(ByVal pArticuloPadre_Id As String, ByVal pFecha_Act As Date) As Boolean

        Try

            Dim MyQuery As New TQuery(Me._Transaccion.Conexion)

            With MyQuery
                .Selected(New TField("Articulo_Codigo_Hijo"))
                .From(New TFrom("Articulo", True))


                .Where(New TField("Emp_ID"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("Articulo_ID"), OperadoresFiltros.igual, New TValue(pArticuloPadre_Id))

                If (MyQuery.Open) Then
                    If (MyQuery.RowCount > 0) Then
                        Dim MyIns As New TInsert(Me._Transaccion.Conexion)

                        With MyIns
                            .Table = "Descuento_Venta_Articulo"

                            .Into("Emp_ID", New TValue(Me._Cols.Emp_Id))
                            .Into("Descuento_ID", New TValue(Me._Cols.Descuento_Id))
                            .Into("Articulo_ID", New TValue(MyQuery.Data.Rows(0)("Articulo_Codigo_Hijo")))
                            .Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))

                            If Not .Execute Then
                                Me._MsgError = .MSG_Error
                                Return False
                            End If

                        End With

                    End If
                Else
                    Me._MsgError = MyQuery.MSG_Error
                    Return False
                End If

            End With

            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one article row per row of the first loaded table, taking the article from column id
    ''' and the percentage from column Monto. All rows share the keys in _Cols and the same date.
    ''' </summary>
    Private Function Salvar_Articulos(ByVal pFecha_Act As Date) As Boolean

        Try
            For Each row As DataRow In Me._Data.Tables(0).Rows

                Dim MyIns As New TInsert(Me._Transaccion.Conexion)

                With MyIns
                    .Table = "Descuento_Venta_Articulo"

                    .Into("Emp_ID", New TValue(Me._Cols.Emp_Id))
                    .Into("Descuento_ID", New TValue(Me._Cols.Descuento_Id))
                    .Into("Articulo_ID", New TValue(row("id")))
                    .Into("Descuento_Porcentaje", New TValue(row("Monto")))
                    .Into("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))

                    ' Stops at the first failed insert; this method does not undo rows inserted in
                    ' earlier iterations.
                    If Not .Execute Then
                        Me._MsgError = .MSG_Error
                        Return False
                    End If

                End With
            Next
            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps the discount header in Descuento_Venta with the given date, matched by the Emp_Id and
    ''' Descuento_Id held in _Cols.
    ''' </summary>
    Private Function Modificar_Fecha_Descuento(ByVal pFecha_Act As Date) As Boolean

        Try

            Dim MyUpd As New TUpdate(Me._Transaccion.Conexion)

            MyUpd.Table = "Descuento_Venta"
            MyUpd.SetValue("Descuento_Fec_Actualizacion", New TValue(pFecha_Act))

            MyUpd.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_Id))
            MyUpd.Where(New TField("Descuento_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Descuento_Id))

            If Not MyUpd.Execute Then
                Me._MsgError = MyUpd.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Clears the record, then copies the keys from the first row of the first loaded table. It
    ''' needs at least one row, because Rows(0) throws on an empty table.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Me._Cols.Initialize()

        Dim MyTables As DataTable = Me._Data.Tables(0)

        With MyTables.Rows(0)

            Me._Cols.Emp_Id = CInt(.Item("Emp_Id"))
            Me._Cols.Descuento_Id = CInt(.Item("Descuento_Id"))

        End With

    End Sub

    ''' <summary>
    ''' The next id is the highest Descuento_id of the company plus one. For example, a highest
    ''' value of 7 gives 8. It returns 1 when the company has no rows (MAX is null); a failed
    ''' query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim MyQuery As New TQuery(Me._Transaccion.Conexion)

        With MyQuery
            .Selected(New TMax(New TField("A", "Descuento_id"), "Maximo"))
            ' The maximum is taken per company, so different companies can hold the same
            ' Descuento_Id.
            .From(New TFrom("Descuento_Venta_Cliente", "A", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Me._Cols.Emp_Id))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function


End Class
