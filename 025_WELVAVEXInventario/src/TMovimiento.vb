' Inventory movements are stored as a header row in Mov_Inventario_Encabezado plus detail and lot
' rows, and this class loads, inserts, modifies and deletes them through the shared _Transaccion
' connection. The key fields in _Cols (Emp_Id, Suc_Id, Bodega_Id, Mov_Id) pick the movement for
' every query, update and delete here. ListKey fills _Data with tables for the header, detail and
' lots, and Modify then reads the header from the table named "Encabezado". Insert writes header,
' detail and lots in that order, while the delete paths remove lots, detail and header in that
' order. Every public operation catches its errors, logs them with Save_Msg, stores the text in
' _MsgError and returns False instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Partial Public Class TMovimiento
    Inherits TManagerTable


	''' <summary>
	''' Current record; ListKey and ListMovimiento filter by its key fields, and Modify overwrites
	''' those keys from the loaded header row before using them.
	''' </summary>
	Private _Cols As New TRegMovimiento
	Private _ColsList As New List(Of TRegMovimiento)
	Private _GenerarDetalle As Boolean = False
	''' <summary>
	''' When False, Insert neither begins, commits nor rolls back, leaving transaction control to a
	''' caller that shares the connection; Remove does not consult this flag.
	''' </summary>
	Private _IniciarTransaccion As Boolean
	Private _Encabezado As DataTable
	Private _Detalle As DataTable
	Private _dtExistenciasNegativas As DataTable
    ''' <summary>
    ''' Filled, together with _ParamEmpresa, by the Cargar_Moneda call in Modify, which must run
    ''' before the dollar conversion reads Col.Monto and the currency codes.
    ''' </summary>
    Private _Moneda_Tipo_Cambio As WELVAVEX.Catalogos.TMonedaCambio
    Private _ParamEmpresa As TRegParamEmpresa
    ''' <summary>
    ''' pIniciarTransaccion defaults to True, so Insert manages its own transaction unless the
    ''' caller opts out; the flag is stored before GenereEstructura runs.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, Optional pIniciarTransaccion As Boolean = True)
		MyBase.New(pConexion)
		_IniciarTransaccion = pIniciarTransaccion

		GenereEstructura()
	End Sub

	Public Property Col() As TRegMovimiento
		Get
			Return _Cols
		End Get
		Set(ByVal value As TRegMovimiento)
			_Cols = value
		End Set
	End Property

	Public Property ColsList() As List(Of TRegMovimiento)
		Get
			Return _ColsList
		End Get
		Set(ByVal value As List(Of TRegMovimiento))
			_ColsList = value
		End Set
	End Property

	Public Property GenerarDetalle() As Boolean
		Get
			Return _GenerarDetalle
		End Get
		Set(ByVal value As Boolean)
			_GenerarDetalle = value
		End Set
	End Property

	Public Property Encabezado() As DataTable
		Get
			Return _Encabezado
		End Get
		Set(ByVal value As DataTable)
			_Encabezado = value
		End Set
	End Property

	Public Property Detalle() As DataTable
		Get
			Return _Detalle
		End Get
		Set(ByVal value As DataTable)
			_Detalle = value
		End Set
	End Property
	Public ReadOnly Property Existencias_Negativas() As DataTable
		Get
			Return _dtExistenciasNegativas
		End Get
	End Property

#Region "Operaciones con bases de datos"
	''' <summary>
	''' Any step that returns False is turned into an exception carrying _MsgError, so a single
	''' Catch handles logging and rollback for all three steps; rollback happens only when this
	''' method began the transaction.
	''' </summary>
	Public Overrides Function Insert() As Boolean

		Try
			If _IniciarTransaccion Then _Transaccion.BeginTransaction()

			' The header goes in first, then the detail lines, then the lot lines; a failure at
			' any step stops the later ones.
			If Not Insertar_Encabezado() Then
				Throw New Exception(_MsgError)
			End If

			If Not Insertar_Detalle() Then
				Throw New Exception(_MsgError)
			End If

			If Not Insertar_Detalle_Lote() Then
				Throw New Exception(_MsgError)
			End If

			If _IniciarTransaccion Then _Transaccion.Commit()

			Return True

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			If _IniciarTransaccion Then _Transaccion.RollBack()
			Return False

		End Try

	End Function

	''' <summary>
	''' Requires _Data to already hold an "Encabezado" table with at least one row, as loaded by
	''' ListKey; if it has none, the Rows(0) access throws, the Catch turns that into False, and
	''' nothing is written.
	''' </summary>
	Public Overrides Function Modify() As Boolean

		Try

			Dim vEncabezadoRow As DataRow = _Data.Tables("Encabezado").Rows(0)

			_Cols.Emp_Id = vEncabezadoRow("Emp_Id")
			_Cols.Suc_Id = vEncabezadoRow("Suc_Id")
			_Cols.Bodega_Id = vEncabezadoRow("Bodega_Id")
			_Cols.Mov_Id = vEncabezadoRow("Mov_Id")
			' The keys and Tipo_Ajuste are copied from the header row before
			' ValidaEstadoMovimiento is called, so _Cols identifies this movement; a non-empty
			' reason aborts the change before anything is written.
			_Cols.Tipo_Ajuste = vEncabezadoRow("Mov_Tipo_Ajuste")


			Dim razon As String = ValidaEstadoMovimiento()
			If razon <> "" Then Throw New Exception(razon)

			If Not IsNothing(_Data.Tables("Encabezado").Rows(0)) Then

				Dim vEncabezado As DataRow = _Data.Tables("Encabezado").Rows(0)

				_Cols.Emp_Id = vEncabezado("Emp_Id")
				_Cols.Suc_Id = vEncabezado("Suc_Id")
				_Cols.Bodega_Id = vEncabezado("Bodega_Id")
				_Cols.Mov_Id = vEncabezado("Mov_Id")
				_Cols.Usuario_Id = vEncabezado("Usuario_Id")

                Call Cargar_Moneda()

                ' Converts the header's Mov_Subtotal between the company's local and dollar
                ' currencies using the rate in _Moneda_Tipo_Cambio.Col.Monto; the same result is
                ' written to both Mov_Subtotal_Dolar and Mov_Subtotal_Ant_Dolar below.
                Dim lsubtotal_dolar As Double = _Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, vEncabezado("Mov_Subtotal"))

                ' OrElse stops at the first failing step, in the order: delete detail, insert
                ' detail, delete lots, insert lots. Modify opens no transaction itself, so making
                ' these deletes and re-inserts atomic is left to the caller's _Transaccion.
                If Not BorrarDetalle() OrElse Not Insertar_Detalle() OrElse Not BorrarDetalle_Lotes() OrElse Not Insertar_Detalle_Lote() Then
                    Return False
                Else
                    Dim up As TUpdate = New TUpdate(_Transaccion.Conexion)

                    up.Table = "Mov_Inventario_Encabezado"

                    up.SetValue("Tipo_Id", New TValue(vEncabezado("Tipo_Id")))

                    ' Usuario_Id is updated only when it is positive, so a zero in the row keeps
                    ' the stored user.
                    If vEncabezado("Usuario_Id") > 0 Then up.SetValue("Usuario_Id", New TValue(vEncabezado("Usuario_Id")))

                    up.SetValue("Suc_Destino", New TValue(vEncabezado("Suc_Destino")))
                    up.SetValue("Bodega_Destino", New TValue(vEncabezado("Bodega_Destino")))
                    up.SetValue("Mov_Tipo_Ajuste", New TValue(vEncabezado("Mov_Tipo_Ajuste")))
                    up.SetValue("Mov_Fecha", New TValue(vEncabezado("Mov_Fecha")))
                    up.SetValue("Mov_Fecha_Aplicado", New TValue(vEncabezado("Mov_Fecha_Aplicado")))
                    up.SetValue("Mov_Fecha_Anulado", New TValue(vEncabezado("Mov_Fecha_Anulado")))
                    up.SetValue("Mov_Fecha_Despachado", New TValue(vEncabezado("Mov_Fecha_Despachado")))
                    up.SetValue("Mov_Fecha_Impreso", New TValue(vEncabezado("Mov_Fecha_Impreso")))
                    up.SetValue("Mov_Fecha_Ingreso", New TValue(vEncabezado("Mov_Fecha_Ingreso")))
                    up.SetValue("Mov_Fecha_Recibido", New TValue(vEncabezado("Mov_Fecha_Recibido")))
                    up.SetValue("Mov_Subtotal", New TValue(vEncabezado("Mov_Subtotal")))
                    up.SetValue("Mov_Total", New TValue(vEncabezado("Mov_Total")))
                    up.SetValue("Mov_Precio_Total", New TValue(vEncabezado("Mov_Precio_Total")))
                    up.SetValue("Mov_Comentario", New TValue(vEncabezado("Mov_Comentario")))
                    up.SetValue("Mov_Estado", New TValue(vEncabezado("Mov_Estado")))
                    up.SetValue("Mov_Utilizado", New TValue(vEncabezado("Mov_Utilizado")))
                    up.SetValue("Mov_Interbodega", New TValue(vEncabezado("Mov_Interbodega")))
                    up.SetValue("Mov_Aplicar_Consignacion", New TValue(vEncabezado("Mov_Aplicar_Consignacion")))
                    up.SetValue("Mov_Usuario_Aplica", New TValue(vEncabezado("Mov_Usuario_Aplica")))
                    up.SetValue("Mov_Usuario_Anula", New TValue(vEncabezado("Mov_Usuario_Anula")))
                    up.SetValue("Mov_Usuario_Recibe", New TValue(vEncabezado("Mov_Usuario_Recibe")))
                    up.SetValue("Mov_Subtotal_Dolar", New TValue(lsubtotal_dolar))
                    up.SetValue("Mov_Subtotal_Ant_Dolar", New TValue(lsubtotal_dolar))

                    ' The WHERE clause uses the keys taken from the header row at 127–130, so the
                    ' update targets exactly the loaded movement.
                    up.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    up.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    up.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                    up.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

                    If up.Execute Then
                        Return True
                    Else
                        Save_Msg(Me, up.MSG_Error, "Modify")
                        _MsgError = up.MSG_Error
                        Return False
                    End If
                End If

            Else
				Save_Msg(Me, "No hay Encabezado", "Modify")
				_MsgError = "No hay Encabezado"
				Return False
			End If

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try

	End Function

	''' <summary>
	''' Unlike Insert, this always begins its own transaction. Validation runs before
	''' BeginTransaction, so a rejected state needs no rollback; child rows are deleted before the
	''' header they belong to.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Dim vBeginTransaction As Boolean = False

		Try
            Dim razon As String = ValidaEstadoMovimiento()
            If razon <> "" Then Throw New Exception(razon)

            _Transaccion.BeginTransaction()
			' The flag marks that a transaction is open, so the Catch rolls back only after
			' BeginTransaction has succeeded and never after Commit.
			vBeginTransaction = True

			If Not Me.BorrarDetalle_Lotes() Then
				Throw New Exception(_MsgError)
			End If

			If Not Me.BorrarDetalle Then
				Throw New Exception(_MsgError)
			End If

			If Not Me.BorrarEncabezado Then
				Throw New Exception(_MsgError)
			End If

			_Transaccion.Commit()
			vBeginTransaction = False
			Return True
		Catch ex As Exception
            If vBeginTransaction Then _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try

    End Function

    ''' <summary>
    ''' Deletes lot lines, detail lines and then the header with no transaction of its own. If the header
    ''' delete fails, the detail delete is already done on the caller's connection.
    ''' </summary>
    Public Function RemoveSinTrans() As Boolean

        Try

            Dim razon As String = ValidaEstadoMovimiento()
            If razon <> "" Then Throw New Exception(razon)

            If Not Me.BorrarDetalle_Lotes() Then
                Throw New Exception(_MsgError)
            End If

            If Me.BorrarDetalle Then
                If Not Me.BorrarEncabezado Then
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one movement by its key into _Data as three tables: the header, then the tables
    ''' returned by ListarDetalle and ListarDetalleLotes.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
		Try
			Dim dtDato As TQuery

			dtDato = New TQuery(_Transaccion.Conexion)

			dtDato.Selected(New TField("A", "Emp_Id"))
			dtDato.Selected(New TField("A", "Suc_Id"))
			dtDato.Selected(New TField("A", "Bodega_Id"))
			dtDato.Selected(New TField("A", "Mov_Id"))
			dtDato.Selected(New TField("A", "Tipo_Id"))
			dtDato.Selected(New TField("A", "Usuario_Id"))
			dtDato.Selected(New TField("A", "Suc_Destino"))
			dtDato.Selected(New TField("A", "Bodega_Destino"))
			dtDato.Selected(New TField("A", "Mov_Tipo_Ajuste"))
			dtDato.Selected(New TField("A", "Mov_Fecha"))
			dtDato.Selected(New TField("A", "Mov_Fecha_Aplicado"))
			dtDato.Selected(New TField("A", "Mov_Fecha_Anulado"))
			dtDato.Selected(New TField("A", "Mov_Fecha_Despachado"))
			dtDato.Selected(New TField("A", "Mov_Fecha_Impreso"))
			dtDato.Selected(New TField("A", "Mov_Fecha_Ingreso"))
			dtDato.Selected(New TField("A", "Mov_Fecha_Recibido"))
			dtDato.Selected(New TField("A", "Mov_Subtotal"))
			dtDato.Selected(New TField("A", "Mov_Total"))
			dtDato.Selected(New TField("A", "Mov_Precio_Total"))
			dtDato.Selected(New TField("A", "Mov_Comentario"))
			dtDato.Selected(New TField("A", "Mov_Estado"))
			dtDato.Selected(New TField("A", "Mov_Utilizado"))
			dtDato.Selected(New TField("A", "Mov_Interbodega"))
			dtDato.Selected(New TField("A", "Mov_Aplicar_Consignacion"))
			dtDato.Selected(New TField("A", "Mov_Usuario_Aplica"))
			dtDato.Selected(New TField("A", "Mov_Usuario_Anula"))
			dtDato.Selected(New TField("A", "Mov_Usuario_Recibe"))
			dtDato.Selected(New TField("A", "Orden_Id"))
			dtDato.Selected(New TField("A", "Mov_Estado_Interfaz"))
			dtDato.Selected(New TField("A", "Transporte_Id"))

			dtDato.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
			dtDato.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			dtDato.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			dtDato.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			' The adjustment type filter is added only when Tipo_Ajuste is positive, so with 0 the
			' key fields alone select the row.
			If _Cols.Tipo_Ajuste > 0 Then dtDato.Where(New TField("Mov_Tipo_Ajuste"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Ajuste))
			dtDato.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))


			If dtDato.Open Then
				If dtDato.RowCount > 0 Then
					_Eof = False

					Clear()
					Dim dtTable As DataTable
					' The header data is copied and named "Encabezado" because Modify looks up
					' that table name in _Data.
					dtTable = dtDato.Data.Copy
					dtTable.TableName = "Encabezado"
					_Data.Tables.Add(dtTable)

					_Data.Tables.Add(Me.ListarDetalle)
					_Data.Tables.Add(Me.ListarDetalleLotes)

					Record_Load()

					Return True
				Else
					' When no row matches, the method returns False with _Eof set, _MsgError
					' cleared and _Cols reinitialized, whereas a failed query leaves the error
					' text in _MsgError.
					_Eof = True
					_MsgError = ""
					_Cols.Initialize()
					Return False
				End If
			Else
				Save_Msg(Me, dtDato.MSG_Error, "ListKey")
				_MsgError = dtDato.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' A lightweight lookup that reads only the adjustment type, state and order id of the keyed
	''' movement. It returns the state through pEstado and stores the other two in _Cols; when no
	''' row matches it returns False and leaves all of them unchanged.
	''' </summary>
	Public Function ListMovimiento(ByRef pEstado As String) As Boolean
		Try
			Dim dtDato As TQuery

			dtDato = New TQuery(_Transaccion.Conexion)

            dtDato.Selected(New TField("A", "Mov_Tipo_Ajuste"))
            dtDato.Selected(New TField("A", "Mov_Estado"))
            dtDato.Selected(New TField("A", "Orden_Id"))

			dtDato.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
			dtDato.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			dtDato.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			dtDato.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			dtDato.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))


			If dtDato.Open Then
				If dtDato.RowCount > 0 Then
                    _Cols.Tipo_Ajuste = dtDato.Data.Rows(0).Item("Mov_Tipo_Ajuste")
                    pEstado = dtDato.Data.Rows(0).Item("Mov_Estado")
                    _Cols.Orden_Id = dtDato.Data.Rows(0).Item("Orden_Id")
					Return True
				Else
					Return False
				End If
			Else
				Save_Msg(Me, dtDato.MSG_Error, "ListKey")
                Return False
            End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
