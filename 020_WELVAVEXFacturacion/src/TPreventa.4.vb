' Reloads a stored preventa, identified by company, branch and preventa id, so that it can be
' reprinted or printed as a proforma, and reads back its status. ReImprimir loads the header and
' detail, then copies display values from the customer, seller, user and affiliate records into
' _Cols. Imprimir_Proforma rebuilds _Data as three tables, Encabezado, Detalle and Servicio, from
' joined queries, with Determinar_Detalle and Determinar_Detalle_Servicio adding the line tables.
' Exists and Consulta_Estado read the Estado column, but Exists takes its key from the first
' Encabezado row in _Data while the other methods use the key in _Cols. Failures are reported
' through _MsgError, which callers read after a False or sentinel result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports WELVAVEX.Catalogos
Imports System.Math
Imports WELVAVEX.Contabilidad

Partial Public Class TPreventa
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Declaraciones "

#End Region


#Region "Operaciones "

    ''' <summary>
    ''' Returns True only when the header is found; the Boolean from Consulta_Detalle is not
    ''' checked, so a failed detail load does not change the result on its own.
    ''' </summary>
    Public Function ReImprimir() As Boolean
        Dim Resultado As Boolean = False
        Try
            If Consulta_Encabezado("PV_Preventa_Encabezado") Then
                Consulta_Detalle("PV_Preventa_Detalle")
                Resultado = True
            End If
            If Resultado Then
                ' All three lookups share the open connection of _Transaccion and are keyed from
                ' _Cols values that must already be loaded.
                Dim Cliente As New TCliente(_Transaccion.Conexion)
                Dim Vendedor As New TVendedor(_Transaccion.Conexion)
                Dim Usuario As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
                Cliente.Col.Emp_Id = _Cols.Emp_Id
                Cliente.Col.Cliente_Id = _Cols.Cliente_Id
                ' When ListKey finds no record, the phone and address fields keep whatever values
                ' _Cols already held.
                If Cliente.ListKey() Then
                    _Cols.Cliente_Telefono = Cliente.Col.Telefono
                    _Cols.Cliente_Direccion = Cliente.Col.Direccion
                End If
                Vendedor.Col.Emp_Id = _Cols.Emp_Id
                Vendedor.Col.Vendedor_Id = _Cols.Vendedor_Id
                If Vendedor.ListKey() Then
                    _Cols.Vendedor = Vendedor.Col.Nombre_Completo
                End If

                Usuario.Col.Usuario_Id = _Cols.Usuario_Id
                If Usuario.ListKey() Then
                    _Cols.Usuario = Usuario.Col.Nombre
                End If


                ' The affiliate lookup runs only for a positive Afiliado_Id, so for 0 the
                ' Afiliado_Nombre field is left as it was.
                If _Cols.Afiliado_Id > 0 Then
                    Dim Afiliado As New TClienteAfiliado(_Transaccion.Conexion)
                    Afiliado.Col.Emp_Id = _Cols.Emp_Id
                    Afiliado.Col.Cliente_Id = _Cols.Cliente_Id
                    Afiliado.Col.Afiliado_Id = _Cols.Afiliado_Id
                    If Afiliado.ListKey() Then
                        _Cols.Afiliado_Nombre = Afiliado.Col.Afiliado_Nombre
                    End If
                End If

                ' Copies the preventa number into Factura_Id before the service and
                ' pending-delivery values are loaded.
                _Cols.Factura_Id = _Cols.Preventa_Id
                _Cols.Servicios = Cargar_Servicio_Reimprimir()
                _Cols.Pendiente_Entrega = Cargar_Pendiente_Entrega_Reimprimir()
                ' A False from the observation load counts as an error only when it left a message
                ' in _MsgError; with an empty message the reprint still returns True.
                If Not Consulta_Detalle_Observacion("PV_Preventa_Detalle_Observacion") Then
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                End If

            End If
        Catch ex As Exception
            ' Every exception in the lookups is logged with ex.Source, stored in _MsgError and
            ' turns the result to False.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Resultado = False
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' The key comes from row 0 of the Encabezado table in _Data, not from _Cols, so that table
    ''' must exist with at least one row; otherwise the access throws and the Catch returns False.
    ''' pEstado is set only when a matching row exists.
    ''' </summary>
    Public Function Exists(Optional ByRef pEstado As String = "") As Boolean
        Try
            Dim Datar As DataRow
            Datar = _Data.Tables("Encabezado").Rows(0)
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Estado"))
            Query.From(New TFrom("PV_Preventa_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Datar("Emp_Id")))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Datar("Suc_Id")))
            Query.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(Datar("Preventa_Id")))
            ' A failed Open is thrown so the Catch logs it; an empty result returns False and
            ' leaves _MsgError unchanged.
            If Query.Open Then
                If Query.RowCount > 0 Then
                    pEstado = CStr(Query.Data.Rows(0)("Estado"))
                    Exists = True
                Else
                    Return False
                End If
            Else
                Throw New Exception(Query.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Exists")
            _MsgError = ex.Message
            Exists = False
        End Try
    End Function

    Public Function Imprimir_Proforma(ByVal pInformacionJuridicaSucursal As Boolean) As Boolean
        Try
            ' Builds the Proforma_Tipo column: TipoDoc_id 1 gives "Contado" and any other value
            ' falls to the default "Crédito".
            Dim Tipo_Pago As New TCase(New TField("A", "TipoDoc_id"), New TValue("Crédito"), "Proforma_Tipo")
            Tipo_Pago.AddWhen(New TValue(1), New TValue("Contado"))

            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Emp_Id"))
            ' Either source is output under the alias Emp_Nombre, so consumers see the same column
            ' name whichever name is chosen.
            If pInformacionJuridicaSucursal Then
                Cmd.Selected(New TField("C", "Suc_Regimen_Nombre", "Emp_Nombre"))
            Else
                Cmd.Selected(New TField("B", "Emp_Nombre"))
            End If
            Cmd.Selected(New TField("A", "Suc_Id"))
            Cmd.Selected(New TField("C", "Suc_Nombre"))
            Cmd.Selected(New TField("A", "Preventa_Id", "Proforma_Id"))
            Cmd.Selected(New TField("A", "Cliente_Id"))
            Cmd.Selected(New TField("D", "Cliente_Nombre"))
            Cmd.Selected(New TField("A", "Afiliado_Id"))
            ' A constant empty Afiliado_Nombre column keeps that field in the header layout; this
            ' query does not fill it.
            Cmd.Selected(New TValue("", "Afiliado_Nombre"))
            Cmd.Selected(New TField("A", "Preventa_Cliente"))
            Cmd.Selected(New TField("A", "Vendedor_Id"))
            Cmd.Selected(New TField("E", "Vendedor_Nombre_Completo", "Vendedor_Nombre"))
            Cmd.Selected(New TField("A", "Preventa_Fecha", "Proforma_Fecha"))
            Cmd.Selected(New TField("A", "Preventa_Proforma_Fecha_Vence", "Proforma_Fecha_Vencimiento"))
            Cmd.Selected(Tipo_Pago)
            Cmd.Selected(New TField("A", "Preventa_Articulos"))
            Cmd.Selected(New TField("A", "Preventa_Costo"))
            Cmd.Selected(New TField("A", "Preventa_Subtotal", "Proforma_Subtotal"))
            Cmd.Selected(New TField("A", "Preventa_Descuento"))
            Cmd.Selected(New TField("A", "Preventa_Gasto"))
            Cmd.Selected(New TField("A", "Preventa_Impuesto"))
            Cmd.Selected(New TField("A", "Preventa_Total"))
            Cmd.Selected(New TField("D", "Cliente_Email"))
            Cmd.Selected(New TField("D", "Cliente_Telefono"))
            Cmd.Selected(New TField("D", "Cliente_Celular"))
            Cmd.Selected(New TField("F", "Cadena_Razon_Social", "Emp_Razon_Social"))
            Cmd.Selected(New TField("F", "Cadena_Cedula_Juridica", "Emp_Cedula"))
            Cmd.Selected(New TField("F", "Cadena_Telefono", "Emp_Telefono"))
            Cmd.Selected(New TField("F", "Cadena_Direccion", "Emp_Direccion"))

            ' The equality filters below link all six tables, so a header with no matching
            ' Empresa, Sucursal, Cliente, Vendedor or Cadena row yields no rows at all.
            Cmd.From(New TFrom("PV_Preventa_Encabezado", "A", True))
            Cmd.From(New TFrom("Empresa", "B", True))
            Cmd.From(New TFrom("Sucursal", "C", True))
            Cmd.From(New TFrom("Cliente", "D", True))
            Cmd.From(New TFrom("Vendedor", "E", True))
            Cmd.From(New TFrom("Cadena", "F", True))
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Cmd.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Preventa_Id))
            Cmd.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Cmd.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Cmd.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Cmd.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Cmd.Where(New TField("D", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            Cmd.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Cmd.Where(New TField("E", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("A", "Vendedor_Id"))
            ' The chain data is reached through the branch's Cadena_Id, so the legal name, id,
            ' phone and address come from the branch's chain.
            Cmd.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Cmd.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("F", "Cadena_Id"))
            If Cmd.Open() Then
                If Cmd.RowCount > 0 Then
                    ' Clear() runs only once data is known to exist, and the renamed table becomes
                    ' Encabezado, the name Exists reads.
                    _Eof = False
                    Clear()
                    Cmd.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Cmd.Data)
                    _Cols.Tipo_Id = 1
                    ' Resetting the message lets a Nothing from Determinar_Detalle be told apart:
                    ' with an empty message the proforma has no lines and no Detalle table is
                    ' added; with a message it is thrown.
                    _MsgError = ""
                    Dim Detalle As DataTable = Determinar_Detalle()
                    If Detalle IsNot Nothing Then
                        _Data.Tables.Add(Detalle)
                    ElseIf _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                    ' The service table is added even when it has zero rows; if its query fails,
                    ' the Nothing passed to Tables.Add raises an exception handled by the Catch
                    ' below.
                    _Data.Tables.Add(Determinar_Detalle_Servicio())
                    Return True
                Else
                    ' When nothing matches, _Cols is reset but Clear() is not called, so any
                    ' tables already in _Data stay in place.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Imprimir_Proforma = False
                    Exit Function
                End If
            Else
                ' An Open failure is logged and returned directly instead of being thrown.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "Imprimir")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Imprimir_Proforma = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns the Detalle table, or Nothing both when there are no lines and on failure; only
    ''' failures set _MsgError, so callers must clear it beforehand.
    ''' </summary>
    Protected Function Determinar_Detalle() As DataTable
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Emp_Id"))
            Cmd.Selected(New TField("A", "Suc_Id"))
            Cmd.Selected(New TField("A", "Preventa_Id", "Proforma_Id"))
            Cmd.Selected(New TField("A", "Detalle_Id"))
            Cmd.Selected(New TField("B", "Articulo_Id"))
            Cmd.Selected(New TField("B", "Articulo_Codigo_Principal"))
            Cmd.Selected(New TField("B", "Articulo_Nombre"))
            Cmd.Selected(New TField("B", "Articulo_Nombre_Corto"))
            Cmd.Selected(New TField("A", "Detalle_Cantidad"))
            Cmd.Selected(New TField("A", "Detalle_Costo_Unitario"))
            Cmd.Selected(New TField("A", "Detalle_Precio_Unitario"))
            Cmd.Selected(New TField("A", "Detalle_Descuento_Monto"))
            Cmd.Selected(New TField("A", "Detalle_Descuento_Porc"))
            Cmd.Selected(New TField("A", "Detalle_Gasto_Monto"))
            Cmd.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            Cmd.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            Cmd.Selected(New TField("A", "Detalle_Total"))
            ' Several columns are renamed here so the proforma layout gets its expected names,
            ' such as Proforma_Id and Detalle_CantXEmp.
            Cmd.Selected(New TField("A", "Detalle_Porc_Precio_Sug", "Detalle_Porc_Precio_Sugerido"))
            Cmd.Selected(New TField("A", "Detalle_Factor_Unidades", "Detalle_CantXEmp"))
            Cmd.Selected(New TField("C", "Unidad_Simbolo", "Unidad_Medida"))
            Cmd.Selected(New TField("A", "Detalle_Interfaz_Autorizacion"))
            Cmd.From(New TFrom("PV_Preventa_Detalle", "A", True))
            ' Article data comes from Articulo_Info and the unit symbol through the article's
            ' Unidad_Id; a line whose article or unit has no match is left out.
            Cmd.From(New TFrom("Articulo_Info", "B", True))
            Cmd.From(New TFrom("Unidad", "C", True))
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Cmd.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Preventa_Id))
            Cmd.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Cmd.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            Cmd.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Cmd.Where(New TField("C", "Unidad_Id"), OperadoresFiltros.Igual, New TField("B", "Unidad_Id"))
            If Cmd.Open Then
                If Cmd.RowCount > 0 Then
                    Cmd.Data.TableName = "Detalle"
                    Return Cmd.Data
                End If
                Return Nothing
            Else
                _MsgError = Cmd.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike Determinar_Detalle, the rows are not counted, so a preventa without services still
    ''' gets an empty Servicio table; an Open failure returns Nothing without setting _MsgError.
    ''' </summary>
    Private Function Determinar_Detalle_Servicio() As DataTable
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("A", "Emp_Id"))
            Cmd.Selected(New TField("A", "TipoDoc_id"))
            Cmd.Selected(New TField("A", "Suc_Id"))
            Cmd.Selected(New TField("A", "Preventa_Id"))
            Cmd.Selected(New TField("A", "Servicio_Id"))
            Cmd.Selected(New TField("B", "Servicio_Nombre"))
            Cmd.Selected(New TField("A", "Detalle_Monto"))
            Cmd.Selected(New TField("A", "Detalle_Impuesto"))
            Cmd.Selected(New TField("A", "Detalle_Total"))
            Cmd.From(New TFrom("PV_Preventa_Detalle_Servicio", "A", True))
            Cmd.From(New TFrom("PV_Servicio", "B", True))
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Cmd.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Preventa_Id))
            Cmd.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Cmd.Where(New TField("B", "Servicio_id"), OperadoresFiltros.Igual, New TField("A", "Servicio_id"))
            If Cmd.Open Then
                Cmd.Data.TableName = "Servicio"
                Return Cmd.Data
            End If
            Return Nothing
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Estado 0=Activado, 1=Anulado
    ''' </summary>
    Public Function Consulta_Estado() As Integer
        ' -1 is returned when no row matches or any step fails; only the failure path writes
        ' _MsgError, so a missing preventa gives -1 with the message unchanged.
        Consulta_Estado = -1
        Try
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            Cmd.Selected(New TField("Estado"))
            Cmd.From(New TFrom("PV_Preventa_Encabezado", True))
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Cmd.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Preventa_Id))
            ' The filters use plain field names with no alias because only one table is queried.
            If Not Cmd.Open Then Throw New Exception(Cmd.MSG_Error)

            If Cmd.Data.Rows.Count > 0 Then
                Consulta_Estado = CInt(Cmd.Data.Rows(0)("Estado"))
            End If
        Catch ex As Exception
            ' The error is only stored with a prefix, not logged through Save_Msg as the other
            ' methods do.
            _MsgError = "Cambiar_Estado Preventa " & ex.Message
        End Try
    End Function

#End Region


End Class
