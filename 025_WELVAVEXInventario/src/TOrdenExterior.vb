' Reads and writes one external purchase order, made of a header row plus detail, discount and tax
' sections, through the connection and transaction held by the base manager. Insert, Modify and
' Remove each open a transaction and call the section steps in a fixed order. Any step that
' returns False is turned into an exception carrying _MsgError, so one catch logs the error, keeps
' the message and rolls back. Modify first re-reads the order with ListOrden and refuses to change
' it if it is gone or no longer editable. ListKey loads the header into the shared _Data set as
' "Encabezado", then loads the detail and copies the row into the record.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES.Metodos


Partial Public Class TOrdenExterior
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the current order's keys and values: ListKey, ListOrden and Remove filter on its
    ''' Emp_Id, Suc_Id and Orden_Id, and Modify overwrites those keys from the loaded header row.
    ''' </summary>
    Private _Cols As TRegOrdenExterior
    Private _ParamEmpresa As TRegParamEmpresa
    Private _Moneda_Tipo_Cambio As TMonedaCambio
    Private _SucursalActual, _ProveedorActual As String
    Private _DocumentoActual As Integer
    Private _SucDireccion, _SucTelefono, _SucEmail, _ProvEmail As String
    Private _EmpresaNombre As String
    Private _CBTotal, _DescTotal, _ImpuestoTotal, _CNTotal As Double
    Private _DtDetalle As DataTable
    Private _TituloHtml As String
    Private _Observacion As String
    Private _Empresa_Slogan, _Dir_Entrega, _EmpresaDireccion As String

    ''' <summary>
    ''' The base class receives the connection. A new empty record is created so that Col returns an
    ''' object even before any load.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegOrdenExterior
    End Sub

    ''' <summary>
    ''' Returns the record object itself, not a copy, so callers set the key fields through it
    ''' before calling ListKey, ListOrden or Remove.
    ''' </summary>
    Public Property Col() As TRegOrdenExterior
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegOrdenExterior)
            _Cols = Value
        End Set
    End Property
    ''' <summary>
    ''' Writes the header first and then the detail. Discounts and taxes are written only when _Data
    ''' holds tables with those names, so a missing table is skipped and does not count as a
    ''' failure.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()


            ' Each step reports failure by returning False and setting _MsgError. Throwing here
            ' sends control to the single catch, which undoes the rows already written.
            If Not Insertar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Detalle(False) Then
                Throw New Exception(_MsgError)
            End If


            If _Data.Tables.Contains("Descuentos") Then
                If Not Insertar_Descuentos() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            If _Data.Tables.Contains("Impuestos") Then
                If Not Insertar_Impuestos() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            _Transaccion.Commit()
            Insert = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' The keys come from row 0 of the "Encabezado" table. If that table is missing or empty, the
    ''' lookup throws and the method returns False without writing anything.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            With _Data.Tables("Encabezado").Rows.Item(0)
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.Suc_Id = .Item("Suc_Id")
                _Cols.Bodega_Id = .Item("Bodega_Id")
                _Cols.Orden_Id = .Item("Orden_Id")
            End With

            ' The id is kept in a local variable for the message used when the order can no longer
            ' be found.
            Dim id As Integer = _Cols.Orden_Id
            ' The current state is checked against the database before the transaction starts, so
            ' concurrent changes by other users are detected. For example, if ValidaEstado_Orden
            ' returns "AP", the method throws "La Orden de Compra Exterior 15 fue aplicada por
            ' otro usuario." for order 15. Any state other than AP, AN or RE lets the edit go
            ' ahead.
            If ListOrden() Then
                Dim estado As String = ValidaEstado_Orden()

                If estado = "AP" Then
                    Throw New Exception("La Orden de Compra Exterior " & _Cols.Orden_Id & " fue aplicada por otro usuario.")
                End If

                If estado = "AN" Then
                    Throw New Exception("La Orden de Compra Exterior " & _Cols.Orden_Id & " fue anulada por otro ususario.")
                End If

                If estado = "RE" Then
                    Throw New Exception("La Orden de Compra Exterior " & _Cols.Orden_Id & " fue recibida por otro ususario.")
                End If
            Else
                ' ListOrden also returns False when its query fails, and that case produces this
                ' same message.
                Throw New Exception("La Orden de Compra Exterior " & id & " fue eliminada por otro usuario.")
            End If

            _Transaccion.BeginTransaction()

            If Not Modificar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Detalle(False) Then
                Throw New Exception(_MsgError)
            End If

            ' Unlike Insert, the discount and tax steps run every time, whether or not _Data holds
            ' those tables.
            If Not Modificar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Modify = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Child rows are deleted before the header: taxes, then discounts, then detail. All deletes
    ''' share one transaction, so a failure at any level leaves the whole order in place.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Borrar_Impuestos() Then
                If Borrar_Descuentos() Then
                    If Borrar_Detalle() Then
                        ' The delete uses the transaction's connection so it commits or rolls back
                        ' together with the child deletes.
                        Dim Borrar As New TDelete(_Transaccion.Conexion)

                        With Borrar
                            .Table = "Orden_Exterior_Encabezado"

                            ' The header is matched on Emp_Id, Suc_Id and Orden_Id from _Cols, so
                            ' those three keys must be set before Remove is called.
                            .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                            .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                            .Where(New TField("Orden_Id"), , New TValue(_Cols.Orden_Id))
                            ' A failed header delete is handled here and not by throwing. It has
                            ' the same outcome as the catch: the error is logged and kept, the
                            ' transaction is rolled back, and the method returns False.
                            If .Execute Then
                                _Transaccion.Commit()
                                Remove = True
                            Else
                                Save_Msg(Me, .MSG_Error, "Remove")
                                _MsgError = .MSG_Error
                                _Transaccion.RollBack()
                                Remove = False
                                Exit Function
                            End If

                        End With
                    Else
                        Throw New Exception(_MsgError)
                    End If
                Else
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(_MsgError)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the header of the order named by the keys in _Cols. It joins the warehouse (B) and
    ''' supplier (C) through column-to-column Where conditions and returns the warehouse and
    ''' supplier names with the header columns.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)

            With Consulta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Aduana_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("B", "Bodega_Nombre"))
                .Selected(New TField("A", "Incoterm_Id"))
                .Selected(New TField("A", "Moneda_Id"))

                .Selected(New TField("A", "Pais_Id"))

                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("C", "Prov_Nombre"))


                .Selected(New TField("A", "Transporte_Id"))
                .Selected(New TField("A", "Orden_Fecha_Entrega"))

                .Selected(New TField("A", "Orden_Fecha_Confirmacion"))
                .Selected(New TField("A", "Orden_Fecha_Embarque"))
                .Selected(New TField("A", "Orden_Fecha_Arribo"))

                .Selected(New TField("A", "Orden_Tipo_Transito"))
                .Selected(New TField("A", "Orden_Comentario"))
                .Selected(New TField("A", "Orden_Costo_Bruto"))
                .Selected(New TField("A", "Orden_Costo_Neto"))
                .Selected(New TField("A", "Orden_Descuento"))
                .Selected(New TField("A", "Orden_ProntoPago"))
                .Selected(New TField("A", "Orden_Descuento_Global"))
                .Selected(New TField("A", "Orden_Impuesto"))
                .Selected(New TField("A", "Orden_Estado"))

                .Selected(New TField("A", "Orden_Fecha_Crea"))
                .Selected(New TField("A", "Orden_Usuario_Crea"))
                .Selected(New TField("A", "Orden_Fecha_Aplica"))
                .Selected(New TField("A", "Orden_Usuario_Aplica"))
                .Selected(New TField("A", "Orden_Fecha_Anula"))
                .Selected(New TField("A", "Orden_Usuario_Anula"))

                .Selected(New TField("A", "Orden_Consignacion"))

                .Selected(New TField("A", "Orden_Costo_Neto_Dolar"))
                .Selected(New TField("A", "Orden_Fecha_Fiscal"))
                .Selected(New TField("A", "Orden_Usuario_Fiscal"))
                .Selected(New TField("A", "Orden_Cubicaje_Total"))
                .Selected(New TField("A", "Orden_Cubicaje_Unidad"))

                ' Orden_Tiene_Entrada is selected only here. ListOrden does not read it.
                .Selected(New TField("A", "Orden_Tiene_Entrada"))

                .From(New TFrom("Orden_Exterior_Encabezado", "A"))
                .From(New TFrom("Bodega", "B"))
                .From(New TFrom("Proveedor", "C"))

                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Orden_Id"), , New TValue(_Cols.Orden_Id))

                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), , New TField("A", "Suc_Id"))
                .Where(New TField("B", "Bodega_Id"), , New TField("A", "Bodega_Id"))

                .Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("C", "Prov_Id"), , New TField("A", "Prov_Id"))
                ' Only active suppliers match this condition. An order whose supplier has
                ' Proveedor_Activo other than 1 returns no row and is reported as "No hay datos".
                .Where(New TField("C", "Proveedor_Activo"), , New TValue(1))


            End With

            ' Open returning False means the query itself failed. An empty result is handled
            ' separately and sets _Eof.
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    ' The order of these steps matters: Clear runs first, then the result table is
                    ' named "Encabezado" (the name Modify reads by) and added to _Data. Only after
                    ' that are LlenarDetalleOrdenExt and Record_Load called.
                    Clear()
                    Consulta.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Consulta.Data)
                    LlenarDetalleOrdenExt()
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' When nothing matches, the record is reinitialised, so the keys the caller
                    ' set in _Cols do not survive a miss.
                    _Cols.Initialize()
                    ListKey = False
                End If

            Else
                Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                _MsgError = Consulta.MSG_Error
                ListKey = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same header join as ListKey but has no active-supplier condition. It leaves _Data,
    ''' _Eof and _Cols unchanged and only reports whether the order still exists. Modify relies on
    ''' this to detect an order deleted by another user without disturbing the data being saved.
    ''' </summary>
    Public Function ListOrden() As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)

            With Consulta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Aduana_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("B", "Bodega_Nombre"))
                .Selected(New TField("A", "Incoterm_Id"))
                .Selected(New TField("A", "Moneda_Id"))

                .Selected(New TField("A", "Pais_Id"))

                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("C", "Prov_Nombre"))


                .Selected(New TField("A", "Transporte_Id"))
                .Selected(New TField("A", "Orden_Fecha_Entrega"))

                .Selected(New TField("A", "Orden_Fecha_Confirmacion"))
                .Selected(New TField("A", "Orden_Fecha_Embarque"))
                .Selected(New TField("A", "Orden_Fecha_Arribo"))

                .Selected(New TField("A", "Orden_Tipo_Transito"))
                .Selected(New TField("A", "Orden_Comentario"))
                .Selected(New TField("A", "Orden_Costo_Bruto"))
                .Selected(New TField("A", "Orden_Costo_Neto"))
                .Selected(New TField("A", "Orden_Descuento"))
                .Selected(New TField("A", "Orden_ProntoPago"))
                .Selected(New TField("A", "Orden_Descuento_Global"))
                .Selected(New TField("A", "Orden_Impuesto"))
                .Selected(New TField("A", "Orden_Estado"))

                .Selected(New TField("A", "Orden_Fecha_Crea"))
                .Selected(New TField("A", "Orden_Usuario_Crea"))
                .Selected(New TField("A", "Orden_Fecha_Aplica"))
                .Selected(New TField("A", "Orden_Usuario_Aplica"))
                .Selected(New TField("A", "Orden_Fecha_Anula"))
                .Selected(New TField("A", "Orden_Usuario_Anula"))

                .Selected(New TField("A", "Orden_Consignacion"))

                .Selected(New TField("A", "Orden_Costo_Neto_Dolar"))
                .Selected(New TField("A", "Orden_Fecha_Fiscal"))
                .Selected(New TField("A", "Orden_Usuario_Fiscal"))
                .Selected(New TField("A", "Orden_Cubicaje_Total"))
                .Selected(New TField("A", "Orden_Cubicaje_Unidad"))

                .From(New TFrom("Orden_Exterior_Encabezado", "A"))
                .From(New TFrom("Bodega", "B"))
                .From(New TFrom("Proveedor", "C"))

                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Orden_Id"), , New TValue(_Cols.Orden_Id))

                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), , New TField("A", "Suc_Id"))
                .Where(New TField("B", "Bodega_Id"), , New TField("A", "Bodega_Id"))

                .Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("C", "Prov_Id"), , New TField("A", "Prov_Id"))


            End With

            ' True means at least one row matched. False covers both a missing order and a failed
            ' query, and only the failed query sets _MsgError.
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    ListOrden = True
                Else
                    ListOrden = False
                End If
            Else
                Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                _MsgError = Consulta.MSG_Error
                ListOrden = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListOrden = False
        End Try
    End Function

End Class
