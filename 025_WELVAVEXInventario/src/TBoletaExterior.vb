' Persists and reads an exterior boleta made of a header row, detail rows and lot rows, using the
' query, delete and transaction objects of the data-access layer. Insert, Modify, Modify_Aplicar
' and Remove each wrap their steps in one transaction on _Transaccion. Each turns a helper's False
' result into an exception carrying _MsgError, then rolls back so earlier writes in the same call
' are undone. ListKey loads the header into the shared _Data set as a table named Encabezado and
' then fills detail and lots. Modify and Modify_Aplicar read their keys back from that table, so
' such a load must come before them, while Remove, List and the existence checks take their keys
' from the header record in _Cols. The public methods shown report failure by returning False with
' the reason in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TBoletaExterior
    Inherits TManagerTable

    ''' <summary>
    ''' Header record whose Emp_Id, Suc_Id, Bodega_Id and Boleta_Id feed the filters of Remove,
    ''' ListKey, List and the existence checks; its Estado chooses the branch taken in ListXFechas.
    ''' </summary>
    Dim _Cols As New TRegBoletaExteriorEncabezado
    ''' <summary>
    ''' Detail record, exposed through the Cols property.
    ''' </summary>
    Dim _ColsDetalle As New TRegBoletaExteriorDetalle
    Const _TipoDiferencia As String = "EXTERIOR"
    Dim _ParamEmpresa As TRegParamEmpresa
    Dim _Moneda_Tipo_Cambio As TMonedaCambio
    Dim _Proveedor As Int32

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Exposes the header record; assigning a new one through Set changes the key values that every
    ''' later filter in this class reads.
    ''' </summary>
    Public Property Col() As TRegBoletaExteriorEncabezado
        Get
            Return _Cols
        End Get
        Set(value As TRegBoletaExteriorEncabezado)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Despite the plural name, this property returns the detail record; the header is exposed by
    ''' Col.
    ''' </summary>
    Public Property Cols() As TRegBoletaExteriorDetalle
        Get
            Return _ColsDetalle
        End Get
        Set(value As TRegBoletaExteriorDetalle)
            _ColsDetalle = value
        End Set
    End Property

    ''' <summary>
    ''' Writes header, then detail, then lots inside one transaction. Each helper signals failure by
    ''' returning False with the reason in _MsgError. The Throw carries that text to the Catch, so a
    ''' single rollback undoes whatever the earlier steps wrote.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Insertar_Encabezado() Then
                Throw New System.Exception(_MsgError)
            End If
            If Not Insertar_Detalle() Then
                Throw New System.Exception(_MsgError)
            End If
            ' Lots are written only when _Data holds a Datamatrix table with at least one row;
            ' when the table is missing or empty, header and detail are committed alone. AndAlso
            ' keeps the Rows lookup from running when the table is absent.
            If _Data.Tables.Contains("Datamatrix") AndAlso _Data.Tables("Datamatrix").Rows.Count >= 1 Then
                If Not Insertar_Detalle_Lotes(False) Then
                    Throw New System.Exception(_MsgError)
                End If
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            ' Shared failure path: log the message, keep it in _MsgError for the caller, undo the
            ' transaction and report False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    Public Overrides Function Modify() As Boolean

        Try
            ' Keys come from the first row of the Encabezado table, so _Data must already hold it,
            ' as ListKey leaves it. A missing table, an empty table or a DBNull key makes these
            ' lines throw before the transaction starts, because CInt cannot convert DBNull.
            Dim Row As System.Data.DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = CInt(Row("Emp_Id"))
            _Cols.Suc_Id = CInt(Row("Suc_Id"))
            _Cols.Bodega_Id = CInt(Row("Bodega_Id"))
            _Cols.Boleta_Id = CInt(Row("Boleta_Id"))
            _Cols.Usuario_Autoriza = CInt(Row("Usuario_Autoriza"))
            _Cols.Usuario_Id = CInt(Row("Usuario_Id"))
            Dim CATalogo As Integer = _Cols.Boleta_Id

            ' Header, detail and lots are updated in one transaction; unlike Insert, the lot step
            ' runs without first checking for a Datamatrix table.
            _Transaccion.BeginTransaction()

            If Not Modificar_Encabezado() Then
                Throw New System.Exception(_MsgError)
            End If

            If Not Modificar_Detalle() Then
                Throw New System.Exception(_MsgError)
            End If

            ' Passing False here is the only step that differs from Modify_Aplicar, which passes
            ' True.
            If Not Modificar_Detalle_Lotes(False) Then
                Throw New System.Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean

        Try

            ' Children are deleted before the header inside one transaction. The keys come from
            ' _Cols rather than from the Encabezado table, so the caller must set Emp_Id, Suc_Id,
            ' Bodega_Id and Boleta_Id first.
            _Transaccion.BeginTransaction()

            'BORRA EL DETALLE DE LA BOLETA
            If Not Borrar_Detalle() Then
                Throw New System.Exception(_MsgError)
            End If
            If Not Borrar_Detalle_Lotes() Then
                Throw New System.Exception(_MsgError)
            End If

            'BORRA EL ENCABEZADO DE LA BOLETA
            Dim mDelete As WELVAVEX.AccesoDatos.TDelete

            ' The header delete runs on the transaction's connection, so it commits or rolls back
            ' together with the detail and lot deletes.
            mDelete = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            mDelete.Table = "Boleta_Exterior_Encabezado"

            ' Each of the four filters compares a header key column with the current value held in
            ' _Cols.
            mDelete.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mDelete.Where(New TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mDelete.Where(New TField("Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            mDelete.Where(New TField("Boleta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            ' A failed delete reports its reason in MSG_Error, which becomes the exception text
            ' and so ends up in _MsgError after the rollback.
            If Not mDelete.Execute() Then
                Throw New System.Exception(mDelete.MSG_Error)
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    Public Overrides Function ListKey() As Boolean
        ' Loads one boleta by its four keys together with the creation date of its calculation,
        ' then loads detail and lots. Unlike the write methods, it starts no transaction.
        Try
            Dim Query As WELVAVEX.AccesoDatos.TQuery
            Query = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Calculo_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("B", "Calculo_Fecha_Crea"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))
            ' These single-text fields hold SQL text such as 0 Prov_Id, selecting a literal 0
            ' under each column name. The result thus carries the same column names that
            ' ListBoleta fills from the order and provider tables.
            Query.Selected(New WELVAVEX.AccesoDatos.TField("0 Prov_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("0 Prov_Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("0 Orden_Consignacion"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Subtotal"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Descuento"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Impuesto"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Total"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Estado"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha_Aplica"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Usuario_Aplica"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha_Anula"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Usuario_Anula"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Subtotal_Dolar"))

            Query.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
            Query.From(New TFrom("Calculo_Encabezado", "B", True))

            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Boleta_Id))
            ' Comparing B columns to A columns joins Calculo_Encabezado on company, branch and
            ' calculation id. A header with no matching calculation row returns no row and so
            ' falls through to the history search.
            Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Calculo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Calculo_Id"))

            ' Open returning False means the query itself failed; True with zero rows means no
            ' boleta matched.
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add. The table is named Encabezado because Modify and
                    ' Modify_Aplicar look it up by that name.
                    Clear()
                    Query.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Query.Data)

                    ' Detail and lots are loaded only after the header table is in _Data, with
                    ' False passed to both.
                    LlenarDetalleBoletaExt(False)
                    LlenarDetalleBoletaLotesExt(False)

                    Return True
                Else
                    'Buscar en el histórico
                    Return BuscarEnHistorico()
                End If
            Else
                ' The failure is logged under the name ListKey, and _Data is not touched on this
                ' path.
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Modify_Aplicar() As Boolean

        Try
            ' Same key read and transaction sequence as Modify, with the same precondition that
            ' _Data holds an Encabezado row; only the flag given to the lot update differs.
            Dim Row As System.Data.DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = CInt(Row("Emp_Id"))
            _Cols.Suc_Id = CInt(Row("Suc_Id"))
            _Cols.Bodega_Id = CInt(Row("Bodega_Id"))
            _Cols.Boleta_Id = CInt(Row("Boleta_Id"))
            _Cols.Usuario_Autoriza = CInt(Row("Usuario_Autoriza"))
            _Cols.Usuario_Id = CInt(Row("Usuario_Id"))
            Dim CATalogo As Integer = _Cols.Boleta_Id

            _Transaccion.BeginTransaction()

            If Not Modificar_Encabezado() Then
                Throw New System.Exception(_MsgError)
            End If

            If Not Modificar_Detalle() Then
                Throw New System.Exception(_MsgError)
            End If

            If Not Modificar_Detalle_Lotes(True) Then
                Throw New System.Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    Public Function ListBoleta() As Boolean
        ' Existence check: returns True only when the four-table join yields at least one row. The
        ' query result is not added to _Data, so only the row count reaches the caller.
        Try
            Dim Query As WELVAVEX.AccesoDatos.TQuery
            Query = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Calculo_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("B", "Calculo_Fecha_Crea"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("C", "Prov_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("D", "Prov_Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("C", "Orden_Consignacion"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Subtotal"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Descuento"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Impuesto"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Total"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Estado"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha_Aplica"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Usuario_Aplica"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha_Anula"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Usuario_Anula"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Subtotal_Dolar"))

            Query.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
            Query.From(New TFrom("Calculo_Encabezado", "B", True))
            Query.From(New TFrom("Orden_Exterior_Encabezado", "C", True))
            Query.From(New TFrom("Proveedor", "D", True))

            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            ' There is no Bodega_Id filter here, unlike ListKey, so the boleta number is matched
            ' across every warehouse of the branch.
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Boleta_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Calculo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Calculo_Id"))
            ' The join chain runs A to B on calculation id, B to C on order id, and C to D on
            ' provider id. Any missing link yields zero rows and a False result, with _MsgError
            ' left unchanged.
            Query.Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("C", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("C", "Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Orden_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("D", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("D", "Prov_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("C", "Prov_Id"))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' A failed query and a missing boleta both return False; only this path sets
                ' _MsgError.
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function ListBoletaHist() As Boolean
        ' Checks only the header table for company, branch and boleta number, with no Bodega_Id
        ' filter and no joins. It returns True whenever a header row exists, whatever its
        ' calculation or order links. Like ListBoleta, it keeps none of the data it reads.
        Try
            Dim Query As WELVAVEX.AccesoDatos.TQuery
            Query = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Calculo_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Estado"))

            Query.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))

            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Boleta_Id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

        ' Runs the header query by the four keys in _Cols and stores the result in _Data. It
        ' returns True even when nothing matched, so the caller must read Eof to tell. For
        ' example, no matching row gives _Eof = True together with a True return.
        Try
            Dim Query As WELVAVEX.AccesoDatos.TQuery
            Query = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Calculo_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Subtotal"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Descuento"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Impuesto"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Total"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Estado"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha_Aplica"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Usuario_Aplica"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Fecha_Anula"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Usuario_Anula"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Subtotal_Dolar"))

            Query.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))

            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Boleta_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Boleta_Id))


            If Query.Open Then

                _Eof = (Query.RowCount <= 0)
                Clear()


                ' The table is added without the rename to Encabezado that ListKey applies.
                _Data.Tables.Add(Query.Data)

                _MsgError = ""
                ' The header record is initialized only after its key values have already been
                ' read into the filters above.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Function ListXFechas(pFecha_Inicial As Date, pFecha_Final As Date) As Boolean

        Try
            ' Chooses the date-range listing by _Cols.Estado: the code TO goes to
            ' Listar_Todos_Estados, and any other value goes to Lista_x_Estado. Both receive the
            ' same two dates, and Estado itself is not passed but stays in _Cols.
            If _Cols.Estado <> "TO" Then
                Return Lista_x_Estado(pFecha_Inicial, pFecha_Final)
            Else
                Return Listar_Todos_Estados(pFecha_Inicial, pFecha_Final)
            End If

        Catch ex As Exception
            ' An exception from either helper is logged here and turned into a False return with
            ' the message kept in _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
