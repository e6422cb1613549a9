' Deletes the child detail rows of one preventa and loads a preventa header into the object's data
' set. Each delete method works on the connection held by _Transaccion and runs only when a
' matching table name is present in _Data. Each delete filters on the object's _Emp_Id, _Suc_Id
' and _Preventa_Id fields. Failures are reported by returning False with _MsgError set, not by
' throwing. Consulta_Encabezado filters on the key values in _Cols, clears the object, adds the
' query result to _Data and then calls Record_Load.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.InterfazConta
Imports System.Drawing.Printing


Partial Public Class TPreventa 
    Inherits WELVAVEX.AccesoTablas.TManagerTable



    ''' <summary>
    ''' Removes every tax detail row of the current preventa for its company and branch. When _Data
    ''' has no "Impuestos" table the delete is skipped and True is still returned, so the caller
    ''' cannot tell a skip from a completed delete.
    ''' </summary>
    Protected Function Eliminar_Detalle_Impuestos() As Boolean
        Try
            Dim mRegs As Integer = 0
            ' The delete runs on the connection of _Transaccion, so it joins whatever transaction
            ' that object has open; commit and rollback are left to the caller.
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            ' The delete is gated on whether the table exists in _Data, not on its row count. An
            ' empty "Impuestos" table still clears the stored rows.
            If _Data.Tables.Contains("Impuestos") Then
                With mDelete
                    ' Clear resets the builder before the target table and filters are set.
                    .Clear()
                    .Table = "PV_Preventa_Detalle_Impuestos"
                    ' All three conditions go into the filter. The key values come from the
                    ' object's underscore fields, which must be set before this method is called.
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                    .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                    ' On failure the message holds the builder's error followed by the generated
                    ' SQL text. It is prefixed with the detail name so the caller can see which
                    ' delete failed.
                    If Not .Execute() Then
                        _MsgError = "Impuestos " & .MSG_Error & " " & .SQL
                        Return False
                    End If

                End With

            End If
            ' Reached both after a successful delete and when the table is absent from _Data.
            Return True
        Catch ex As Exception
            ' An exception becomes a False result with its message in _MsgError. Callers must
            ' check the return value, because nothing is rethrown.
            _MsgError = "Impuestos " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as the tax delete, for the expense rows of the preventa. It is gated
    ''' on a "Gasto" table in _Data.
    ''' </summary>
    Protected Function Eliminar_Detalle_Gasto() As Boolean
        Try
            Dim mRegs As Integer = 0
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            If _Data.Tables.Contains("Gasto") Then
                With mDelete
                    .Clear()
                    .Table = "PV_Preventa_Gasto"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                    .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                    If Not .Execute() Then
                        ' The error text combines the builder's message and SQL, as in the other
                        ' deletes.
                        _MsgError = "Gasto " & .MSG_Error & " " & .SQL
                        Return False
                    End If

                End With

            End If
            Return True
        Catch ex As Exception
            _MsgError = "Gasto " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps for the survey rows, gated on an "Encuesta" table in _Data.
    ''' </summary>
    Protected Function Eliminar_Encuesta() As Boolean
        Try
            Dim mRegs As Integer = 0
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            If _Data.Tables.Contains("Encuesta") Then
                With mDelete
                    .Clear()
                    .Table = "PV_Preventa_Encuesta"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                    .Where(New TField("Preventa_id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                    If Not .Execute() Then
                        _MsgError = "Encuesta" & .MSG_Error & " " & .SQL
                        Return False
                    End If

                End With

            End If
            Return True
        Catch ex As Exception
            _MsgError = "Encuesta" & ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Follows the same steps for the laboratory discount rows. The gate table in _Data is named
    ''' "Laboratorio", while the database table has a different name.
    ''' </summary>
    Protected Function Eliminar_Detalle_Laboratorio() As Boolean
        Try
            Dim mRegs As Integer = 0
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            If _Data.Tables.Contains("Laboratorio") Then
                With mDelete
                    .Clear()
                    .Table = "PV_Preventa_Detalle_Laboratorio_Descuento"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                    .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))

                    ' The delete result decides the return value; the number of rows removed is
                    ' not checked, so deleting zero rows still counts as success.
                    If Not .Execute() Then
                        _MsgError = "Laboratorio " & .MSG_Error & " " & .SQL
                        Return False
                    End If

                End With

            End If
            Return True
        Catch ex As Exception
            _MsgError = "Laboratorio " & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Follows the same steps for the insurer detail rows, gated on an "Aseguradora" table in
    ''' _Data.
    ''' </summary>
    Protected Function Eliminar_Aseguradora() As Boolean
        Try
            Dim mRegs As Integer = 0
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            If _Data.Tables.Contains("Aseguradora") Then
                With mDelete
                    .Clear()
                    .Table = "PV_Preventa_Detalle_Aseguradora"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                    .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                    If Not .Execute() Then
                        _MsgError = "Aseguradora " & .MSG_Error & " " & .SQL
                        Return False
                    End If

                End With

            End If
            Return True
        Catch ex As Exception
            _MsgError = "Aseguradora " & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Follows the same steps for the agreement detail rows, gated on a "Convenio" table in _Data.
    ''' </summary>
    Protected Function Eliminar_Detalle_Convenio() As Boolean
        Try
            Dim mRegs As Integer = 0
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            If _Data.Tables.Contains("Convenio") Then
                With mDelete
                    .Clear()
                    .Table = "PV_Preventa_Detalle_Convenio"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                    .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                    If Not .Execute() Then
                        _MsgError = "Convenio " & .MSG_Error & " " & .SQL
                        Return False
                    End If

                End With

            End If
            Return True
        Catch ex As Exception
            _MsgError = "Convenio " & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Follows the same steps for the coupon rows. The gate name in _Data is "CuponDescuento",
    ''' while the rows live in PV_Preventa_Detalle_Cupon.
    ''' </summary>
    Protected Function Eliminar_Detalle_CuponDescuento() As Boolean
        Try
            Dim mRegs As Integer = 0
            Dim mDelete As New TDelete(_Transaccion.Conexion)
            If _Data.Tables.Contains("CuponDescuento") Then
                With mDelete
                    .Clear()
                    .Table = "PV_Preventa_Detalle_Cupon"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Suc_Id))
                    .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Preventa_Id))
                    If Not .Execute() Then
                        _MsgError = "CuponDescuento " & .MSG_Error & " " & .SQL
                        Return False
                    End If

                End With

            End If
            Return True
        Catch ex As Exception
            _MsgError = "CuponDescuento " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads one header row from the table named by pTabla and makes it the current record. The key
    ''' comes from _Cols and includes TipoDoc_id, unlike the delete methods, which use the
    ''' underscore fields and no document type. Returns True only when the query opens and returns
    ''' at least one row.
    ''' </summary>
    Public Function Consulta_Encabezado(ByVal pTabla As String) As Boolean

        Try

            Dim mConsulta As New TQuery(_Transaccion.Conexion)

            With mConsulta

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Preventa_Id"))
                .Selected(New TField("A", "Tipo_Id"))
                .Selected(New TField("A", "SubDoc_id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Afiliado_Id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Vendedor_Id"))
                .Selected(New TField("A", "Preventa_Fecha"))
                .Selected(New TField("A", "Preventa_Articulos"))
                .Selected(New TField("A", "Preventa_Cliente"))
                .Selected(New TField("A", "Preventa_Costo"))
                .Selected(New TField("A", "Preventa_Exento"))
                .Selected(New TField("A", "Preventa_Exento_Bruto"))
                .Selected(New TField("A", "Preventa_Gravado"))
                .Selected(New TField("A", "Preventa_Gravado_Bruto"))
                .Selected(New TField("A", "Preventa_Subtotal"))
                .Selected(New TField("A", "Preventa_Descuento"))
                .Selected(New TField("A", "Preventa_Descuento_Exento"))
                .Selected(New TField("A", "Preventa_Descuento_Gravado"))
                .Selected(New TField("A", "Preventa_Gasto"))
                .Selected(New TField("A", "Preventa_Impuesto"))
                .Selected(New TField("A", "Preventa_Servicio"))
                .Selected(New TField("A", "Preventa_Total"))
                .Selected(New TField("A", "Preventa_Porc_Desc_Global"))
                .Selected(New TField("A", "Operacion_id"))
                .Selected(New TField("A", "Cierre_id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Factura_Fecha"))
                .Selected(New TField("A", "Estado"))
                .Selected(New TField("A", "Preventa_Tipo"))
                .Selected(New TField("A", "Ubicacion_Id"))
                .Selected(New TField("A", "Identificacion_Id"))
                .Selected(New TField("A", "Identificacion_Nombre"))
                .Selected(New TField("A", "Identificacion_Direccion"))
                .Selected(New TField("A", "Preventa_Exonera_Tipo"))
                .Selected(New TField("A", "Preventa_Exonera_NumDoc"))
                .Selected(New TField("A", "Preventa_Exonera_Nombre"))
                .Selected(New TField("A", "Preventa_Exonera_Fecha"))
                .Selected(New TField("A", "Preventa_Exonera_Porcentaje"))
                .Selected(New TField("A", "Preventa_Exonera_Fecha"))
                .Selected(New TField("A", "Preventa_Monto_Retencion"))
                .Selected(New TField("A", "Preventa_Monto_Percepcion"))

                ' Because pTabla is a parameter, the same column list can be read from any table
                ' with this header layout, always under alias A.
                .From(New TFrom(pTabla, "A", True))

                ' These four equality conditions form the filter. _Cols must hold the wanted key
                ' before the call.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Preventa_Id))

                ' A False result from Open means the query itself failed. This is handled apart
                ' from a query that succeeds but finds no rows.
                If .Open Then

                    If .RowCount > 0 Then

                        ' _Eof is False here, which marks that a record is now loaded.
                        _Eof = False
                        ' Clear runs before the result is added, and Record_Load runs only after
                        ' the result table is in _Data, so the load sees the fresh header table.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' When no row matches, _Eof is set, the fixed message is stored and False
                        ' is returned. Clear is not reached on this path, so _Data keeps its
                        ' earlier contents.
                        _Eof = True
                        _MsgError = "No hay datos"
                        Return False
                    End If

                Else
                    ' Query failures go to Metodos.Save_Msg with the method name as the source,
                    ' and are also stored in _MsgError for the caller.
                    Metodos.Save_Msg(Me, .MSG_Error, "Consulta_Encabezado")
                    _MsgError = .MSG_Error
                    Return False

                End If

            End With

        Catch ex As Exception
            ' Exceptions go to Metodos.Save_Msg with the exception's own source instead of the
            ' method name, then are returned as False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

End Class
