' Manages directed-purchase documents: a header row in Inv_Compra_Dirigida_Encabezado plus its
' detail, discount and tax rows, built on TManagerTable. Insert, CDirigida_Insert and Modify each
' open the shared _Transaccion and run four step functions in a fixed order: header, detail,
' discounts, taxes. They commit only if every step succeeds. Remove deletes in the reverse order,
' ending with the header. ListKey loads one header by the key held in _Cols into _Data, and List
' builds a filtered overview query with state labels and user and supplier names. Failures are
' logged through Metodos.Save_Msg and reported as a False return with the text in _MsgError, never
' as an exception to the caller.
Option Explicit On
Option Strict On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TCompraDirigida : Inherits TManagerTable

#Region "Propiedades"
    ''' <summary>
    ''' Current header record. Remove and ListKey read its Emp_Id, Suc_Id and CDirigida_Id as the
    ''' key, ListKey refills it through Record_Load, and both ListKey (on no rows) and List reset it
    ''' with Initialize, which also clears the key.
    ''' </summary>
    Private _Cols As New TRegCompraDirigida
    Public Property Col() As TRegCompraDirigida
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCompraDirigida)
            _Cols = value
        End Set
    End Property
    Public _Det As TRegCompraDirigidaDetalle
#End Region
#Region "Constructores"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region
#Region "Metodos"

    ''' <summary>
    ''' The first step that returns False stops the chain, so later steps never run and the rollback
    ''' undoes the rows already written by earlier steps.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Each step signals failure by returning False and leaving its reason in _MsgError;
            ' rethrowing that text funnels every failure into the single catch below.
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)
            If Not Insertar_Descuentos() Then Throw New Exception(_MsgError)
            If Not Insertar_Impuestos() Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' _MsgError is set again from the exception so callers see the failing step's message
            ' after the rollback.
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same all-or-nothing pattern as Insert, but it runs the CDirigida_ step functions instead.
    ''' </summary>
    Public Function CDirigida_Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not CDirigida_Insertar_Encabezado() Then Throw New Exception(_MsgError)
            If Not CDirigida_Insertar_Detalle() Then Throw New Exception(_MsgError)
            If Not CDirigida_Insertar_Descuentos() Then Throw New Exception(_MsgError)
            If Not CDirigida_Insertar_Impuestos() Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same all-or-nothing pattern as Insert, applied to the four update steps in the same header,
    ''' detail, discounts, taxes order.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Modificar_Encabezado() Then Throw New Exception(_MsgError)
            If Not Modificar_Detalle() Then Throw New Exception(_MsgError)
            If Not Modificar_Descuentos() Then Throw New Exception(_MsgError)
            If Not Modificar_Impuestos() Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Child rows are deleted first (taxes, discounts, detail) and the header last. A failed child
    ''' deletion is thrown to the catch, while a failed header delete is logged and rolled back
    ''' inline with the same result.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Borrar_Impuestos() Then
                If Borrar_Descuentos() Then
                    If Borrar_Detalle() Then
                        ' The delete is built on the transaction's connection, so the Commit or
                        ' RollBack below also covers it.
                        Dim Sql As New TDelete(_Transaccion.Conexion)
                        Sql.Table = "Inv_Compra_Dirigida_Encabezado"
                        ' The header is matched on all three key parts. Omitting any of them would
                        ' widen the delete to other branches or companies that share the remaining
                        ' values.
                        Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        Sql.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
                        If Sql.Execute Then
                            _Transaccion.Commit()
                            Return True
                        Else
                            ' The failure is logged under the source "Remove" before rolling back
                            ' the child deletions done above.
                            Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                            _MsgError = Sql.MSG_Error
                            _Transaccion.RollBack()
                            Return False
                        End If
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
            Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' No transaction is opened here; the header is read directly through the transaction's
    ''' connection and the method returns True only when at least one row matches the key.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim sql As New TQuery(_Transaccion.Conexion)
        Try
            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Suc_Id"))
            sql.Selected(New TField("A", "CDirigida_Id"))
            sql.Selected(New TField("A", "Bodega_Id"))
            sql.Selected(New TField("A", "Prov_Id"))
            sql.Selected(New TField("A", "Agencia_Id"))
            sql.Selected(New TField("A", "CDirigida_Descuento_Global"))
            sql.Selected(New TField("A", "CDirigida_Observacion"))
            sql.Selected(New TField("A", "CDirigida_Costo_Bruto"))
            sql.Selected(New TField("A", "CDirigida_Descuento"))
            sql.Selected(New TField("A", "CDirigida_Impuesto"))
            sql.Selected(New TField("A", "CDirigida_Gasto"))
            sql.Selected(New TField("A", "CDirigida_Bonificacion_Monto"))
            sql.Selected(New TField("A", "CDirigida_Estado"))
            sql.Selected(New TField("A", "CDirigida_Fecha_Crea"))
            sql.Selected(New TField("A", "CDirigida_Usuario_Crea"))
            sql.Selected(New TField("A", "CDirigida_Fecha_Aplica"))
            sql.Selected(New TField("A", "CDirigida_Usuario_Aplica"))
            sql.Selected(New TField("A", "CDirigida_Fecha_Anula"))
            sql.Selected(New TField("A", "CDirigida_Usuario_Anula"))
            sql.Selected(New TField("A", "CDirigida_Fecha_Entrada_Estimada"))
            sql.From(New TFrom("Inv_Compra_Dirigida_Encabezado", "A", True))
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            sql.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))
            If sql.Open Then
                If sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before adding the new table so _Data holds only this result when
                    ' Record_Load reads it into _Cols.
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Record_Load()
                    Return True
                Else
                    ' When nothing matches, _Cols is re-initialized, so its key is lost as well
                    ' and must be set again before the next ListKey or Remove.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' When the query itself fails, _Eof, _Data and _Cols keep their previous values.
                Metodos.Save_Msg(Me, sql.MSG_Error, "ListKey")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            'Condiciones para el Case
            Dim Cnd As New TCase(New TField("A", "CDirigida_Estado"), New TValue("INDEFINIDO"), "Estado")
            ' The CASE maps each state code to a label in the Estado column. For example, AP
            ' becomes Aplicado, and any unlisted code becomes INDEFINIDO.
            Cnd.AddWhen(New TValue("GU"), New TValue("Guardado"))
            Cnd.AddWhen(New TValue("AP"), New TValue("Aplicado"))
            Cnd.AddWhen(New TValue("AN"), New TValue("Anulado"))
            Cnd.AddWhen(New TValue("RE"), New TValue("Pedido"))

            ' The creator, applier and canceller are joined with left joins, and the supplier with
            ' an inner join.
            Dim tj As New TJoin(TTipoJoin.Left, "Seg_Usuario", "B", True)
            tj.Where(New TField("A", "CDirigida_Usuario_Crea"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
            Dim tj1 As New TJoin(TTipoJoin.Left, "Seg_Usuario", "C", True)
            tj1.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "CDirigida_Usuario_Aplica"))
            Dim tj2 As New TJoin(TTipoJoin.Left, "Seg_Usuario", "D", True)
            tj2.Where(New TField("D", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "CDirigida_Usuario_Anula"))
            ' Because this join is inner, headers whose Prov_Id has no Proveedor row are dropped
            ' from the list. The WHERE on the same columns further down repeats this condition.
            Dim tj3 As New TJoin(TTipoJoin.Inner, "Proveedor", "E", True)
            tj3.Where(New TField("E", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "CDirigida_Id"))
            sql.Selected(New TField("A", "CDirigida_Fecha_Aplica"))
            sql.Selected(New TField("A", "CDirigida_Fecha_Crea"))
            sql.Selected(New TField("A", "CDirigida_Fecha_Anula"))
            sql.Selected(New TField("E", "Prov_Nombre", "Proveedor"))
            ' The creator's name is not wrapped in TIsNull, so it comes back null when no matching
            ' user exists.
            sql.Selected(New TField("B", "Usuario_Nombre", "Usuario_Crea"))
            ' The left joins give null names when a document was never applied or cancelled;
            ' TIsNull turns those into empty strings.
            sql.Selected(New TIsNull(New TField("C", "Usuario_Nombre"), New TValue(""), "Usuario_Aplica"))
            sql.Selected(New TIsNull(New TField("D", "Usuario_Nombre"), New TValue(""), "Usuario_Anula"))
            sql.Selected(Cnd)
            sql.From(New TFrom("Inv_Compra_Dirigida_Encabezado", "A", True))
            sql.From(tj)
            sql.From(tj1)
            sql.From(tj2)
            sql.From(tj3)
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            sql.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("E", "Prov_id"))
            ' Supplier and agency filter only together. For example, Proveedor = 5 with Agencia =
            ' 0 adds neither condition, so all suppliers are listed.
            If Param.Proveedor <> 0 And Param.Agencia <> 0 Then
                sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
                sql.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(Param.Agencia))
            End If


            ' Picks which date column the inclusive FechaDesde–FechaHasta range applies to. Filtro
            ' = "CD" always uses the creation date; otherwise Estado AP uses the apply date, AN
            ' uses the cancel date, and GU, RE and TO use the creation date. An empty or other
            ' Estado adds no date range even when date filtering is on.
            If Param.Filtrar_x_Fecha Then
                If Param.Filtro = "CD" Then
                    sql.Where(New TField("A", "CDirigida_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    sql.Where(New TField("A", "CDirigida_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                ElseIf Param.Estado <> String.Empty And Param.Estado = "AP" Then
                    sql.Where(New TField("A", "CDirigida_Fecha_Aplica"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    sql.Where(New TField("A", "CDirigida_Fecha_Aplica"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                ElseIf Param.Estado <> String.Empty And Param.Estado = "GU" Then
                    sql.Where(New TField("A", "CDirigida_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    sql.Where(New TField("A", "CDirigida_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                ElseIf Param.Estado <> String.Empty And Param.Estado = "AN" Then
                    sql.Where(New TField("A", "CDirigida_Fecha_Anula"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    sql.Where(New TField("A", "CDirigida_Fecha_Anula"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                ElseIf Param.Estado <> String.Empty And Param.Estado = "RE" Then
                    sql.Where(New TField("A", "CDirigida_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    sql.Where(New TField("A", "CDirigida_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                ElseIf Param.Estado <> String.Empty And Param.Estado = "TO" Then
                    sql.Where(New TField("A", "CDirigida_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    sql.Where(New TField("A", "CDirigida_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                End If
            End If
            ' A specific code other than TO filters on that exact state, while an empty Estado or
            ' TO restricts the list to the four known codes. The string passed to TConjuntoString
            ' is written so that, once enclosed in single quotes, it lists those four codes.
            If Param.Estado <> String.Empty And Param.Estado <> "TO" Then
                sql.Where(New TField("A", "CDirigida_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            Else
                sql.Where(New TField("A", "CDirigida_Estado"), OperadoresFiltros.En, New TConjuntoString("GU','AP','AN','RE"))
            End If
            If sql.Open() Then
                ' Unlike ListKey, an empty result still returns True, with _Eof carrying the
                ' emptiness. _Cols is reset rather than loaded, and the rows stay in _Data.
                _Eof = sql.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
