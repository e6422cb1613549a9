' Saves a prefactura or proforma, meaning its header plus its dependent child sets. The type in
' _Cols.Tipo selects table and column names by its enum name. Insert and Modify each run a fixed
' chain of step methods inside one _Transaccion, and any step that returns False is turned into an
' exception so a single catch rolls back and keeps the message in _MsgError. ModifySinTransaccion
' runs the same modify chain but leaves transaction control and exceptions to its caller. Remove
' calls the Borrar_ steps before deleting the header, and ListKey loads the header into _Data
' followed by one table per child set.
Partial Public Class TPrefacProforma
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Campos"
#End Region

#Region "Metodos Admin de Tabla"

#Region "Actualizar inventario Cantidad Reserva"
    ''' <summary>
    ''' Sets Cantidad, and sets Fecha_Actualizacion to the current time, on Pv_Prefactura_Web rows
    ''' matching all five key fields of the argument. It uses _Transaccion.Conexion but neither
    ''' begins nor commits a transaction. A failed Execute or any exception returns False, after the
    ''' message is saved through MENSAJES and copied into _MsgError.
    ''' </summary>
    Public Function Update_PrefacturaWeb(pPrefacturaWeb As WELVAVEX.AccesoTablas.TRegPrefactura_Web) As Boolean
        Try
            Dim command As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            command.Table = "Pv_Prefactura_Web"
            command.SetValue("Cantidad", New AccesoDatos.TValue(pPrefacturaWeb.Cantidad))
            command.SetValue("Fecha_Actualizacion", New AccesoDatos.TValue(Now))
            command.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pPrefacturaWeb.Emp_Id))
            command.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pPrefacturaWeb.Suc_Id))
            command.Where(New AccesoDatos.TField("Usuario_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pPrefacturaWeb.Usuario_Id))
            command.Where(New AccesoDatos.TField("Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pPrefacturaWeb.Articulo_Id))
            command.Where(New AccesoDatos.TField("Cliente_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pPrefacturaWeb.Cliente_Id))
            ' Execute returning False is not an exception, so the command's own MSG_Error is what
            ' gets recorded.
            If command.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, command.MSG_Error, "Update_PrefacturaWeb")
                _MsgError = command.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update_PrefacturaWeb")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


#Region "Manager Table"
    ''' <summary>
    ''' Writes the header first and then each child set in this fixed order. Each Insertar_ step
    ''' reports failure by returning False, and _MsgError carries its reason. Rethrowing that reason
    ''' as an exception sends every failure to the one catch, which rolls back all steps already
    ''' written. The result is either the whole document or nothing.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            ' The transaction opens before the first write so every step below shares it.
            _Transaccion.BeginTransaction()

            If Not Insertar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Bonificaciones() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Gasto() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Articulo_Gasto() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Promociones() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Servicios() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Servicio_Impuesto() Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Patrocinador() Then
                Throw New Exception(_MsgError)
            End If

            'Actualizar Proforma
            If _Cols.Tipo = AccesoTablas.tipoFactura.Prefactura Then
                ' This step runs only for Tipo Prefactura. It comes after all child rows are
                ' written and before Commit, so a failure here also undoes the inserts above.
                If Not Actualizar_Proforma_Encabezado() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The catch records ex.Source as the origin, stores the message for the caller and
            ' then rolls back.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Uses the same all-or-nothing pattern as Insert, over nine Modificar_ steps. This chain has
    ''' no services, sponsor or proforma-update step.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            _Transaccion.BeginTransaction()

            If Not Modificar_Encabezado() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Detalle() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Bonificaciones() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Gasto() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Articulo_Gasto() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Impuestos() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Promociones() Then
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Servicio_Impuesto() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The rollback runs before logging here, so the transaction is released even if
            ' Save_Msg itself throws.
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same nine steps as Modify with no BeginTransaction, Commit, RollBack or Try. The
    ''' caller must own the transaction and catch the exception, whose message is _MsgError. The
    ''' method returns True when every step succeeds, and otherwise it throws instead of returning
    ''' False.
    ''' </summary>
    Public Function ModifySinTransaccion() As Boolean


        If Not Modificar_Encabezado() Then
            Throw New Exception(_MsgError)
        End If

        If Not Modificar_Detalle() Then
            Throw New Exception(_MsgError)
        End If

        If Not Modificar_Bonificaciones() Then
            Throw New Exception(_MsgError)
        End If

        If Not Modificar_Descuentos() Then
            Throw New Exception(_MsgError)
        End If

        If Not Modificar_Gasto() Then
            Throw New Exception(_MsgError)
        End If

        If Not Modificar_Articulo_Gasto() Then
            Throw New Exception(_MsgError)
        End If

        If Not Modificar_Impuestos() Then
            Throw New Exception(_MsgError)
        End If

        If Not Modificar_Promociones() Then
            Throw New Exception(_MsgError)
        End If

        If Not Modificar_Servicio_Impuesto() Then
            Throw New Exception(_MsgError)
        End If

        Return True

    End Function


    ''' <summary>
    ''' Runs every delete inside one transaction. The detail rows and the other child sets are
    ''' removed before the header row, which is keyed by Emp_Id, Suc_Id and the document id. For
    ''' prefacturas the proforma header is then restored. Any failing step throws, rolls everything
    ''' back, logs the message under "Remove" and returns False.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            Dim command As AccesoDatos.TDelete
            Dim Resultado As Boolean

            _Transaccion.BeginTransaction()

            'Borrar Detalle
            Resultado = Borrar_Detalle()
            ' A failed detail delete throws here, so the block below runs only after the details
            ' are gone.
            If Not Resultado Then Throw New Exception(_MsgError)

            If Resultado Then
                'Borrar Servicio donde el Iva no es cero
                If Not Borrar_Servicio_Impuesto() Then Throw New Exception(_MsgError)

                'Borrar  Servicios
                If Not Borrar_Servicios() Then Throw New Exception(_MsgError)

                'Borrar Descuento
                If Not Borrar_Descuentos() Then Throw New Exception(_MsgError)

                'Borrar Gasto
                If Not Borrar_Gasto() Then Throw New Exception(_MsgError)

                'Borrar Articulo Gasto
                If Not Borrar_Articulo_Gasto() Then Throw New Exception(_MsgError)

                'Borrar Impuesto
                If Not Borrar_Impuestos() Then Throw New Exception(_MsgError)

                'Borrar Promociones
                If Not Borrar_Promociones() Then Throw New Exception(_MsgError)

                'Borrar Encabezado
                command = New AccesoDatos.TDelete(_Transaccion.Conexion)
                ' The table name is built from the enum name. For example, Tipo Prefactura gives
                ' "PV_Prefactura_Encabezado".
                command.Table = "PV_" & _Cols.Tipo.ToString & "_Encabezado"
                If _Cols.Tipo = AccesoTablas.tipoFactura.Prefactura Then
                    ' Both branches filter on _Cols.Prefactura_Id. Only the key column name
                    ' changes with the type.
                    command.Where(New AccesoDatos.TField("Prefactura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Prefactura_Id))
                Else
                    command.Where(New AccesoDatos.TField("Proforma_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Prefactura_Id))
                End If
                command.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                command.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                ' Restaurar_Proforma_Encabezado runs only after the header delete succeeds, only
                ' for prefacturas, and still before Commit.
                If command.Execute Then
                    If _Cols.Tipo = AccesoTablas.tipoFactura.Prefactura Then
                        'Restaurar Proforma
                        If Not Restaurar_Proforma_Encabezado() Then Throw New Exception(_MsgError)
                    End If
                Else
                    ' A failed header delete throws with the command's error text, which rolls
                    ' back the child deletes already done.
                    Throw New Exception(command.MSG_Error)
                End If

            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads one header by Emp_Id, Suc_Id and "&lt;Tipo&gt;_Id" = _Cols.Prefactura_Id.
    ''' Type-specific columns are aliased to fixed PrefacProf_* names, so both document types yield
    ''' a DataTable of the same shape. On success it rebuilds _Data with the header followed by nine
    ''' child tables. With no row it sets _Eof, stores "No hay datos", resets _Cols and returns
    ''' False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim command As AccesoDatos.TQuery

        Try

            'Llenar el DataSet
            command = New AccesoDatos.TQuery(_Transaccion.Conexion)
            command.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            command.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            ' For example, with Tipo Proforma this reads column Proforma_Id and exposes it as
            ' PrefacProf_Id.
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Id", "PrefacProf_Id"))
            command.Selected(New AccesoDatos.TField("A", "Cliente_Id"))
            command.Selected(New AccesoDatos.TField("A", "Usuario_Id"))
            command.Selected(New AccesoDatos.TField("A", "Vendedor_Id"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Fecha", "PrefacProf_Fecha"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Fecha_Vencimiento", "PrefacProf_Fecha_Vencimiento"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Credito", "PrefacProf_Credito"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Observacion", "PrefacProf_Observacion"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Nota_Encabezado", "PrefacProf_Nota_Encabezado"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Nota_Pie", "PrefacProf_Nota_Pie"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Articulos", "PrefacProf_Articulos"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Costo", "PrefacProf_Costo"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Exento", "PrefacProf_Exento"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Gravado", "PrefacProf_Gravado"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Subtotal", "PrefacProf_Subtotal"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Descuento", "PrefacProf_Descuento"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Gasto", "PrefacProf_Gasto"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Impuesto", "PrefacProf_Impuesto"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Total", "PrefacProf_Total"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Costo_Bonificacion", "PrefacProf_Costo_Bonificacion"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Transporte", "PrefacProf_Transporte"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Transporte_Fecha", "PrefacProf_Transporte_Fecha"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Estado", "PrefacProf_Estado"))
            command.Selected(New AccesoDatos.TField("A", "Taller_Id"))
            command.Selected(New AccesoDatos.TField("A", "Reparacion_Id"))

            command.Selected(New AccesoDatos.TField("A", "Identificacion_Id"))
            command.Selected(New AccesoDatos.TField("A", "Identificacion_Nombre"))
            command.Selected(New AccesoDatos.TField("A", "Identificacion_Direccion"))

            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_TipoDoc", "PrefacProf_TipoDoc"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_SubTipoDoc", "PrefacProf_SubTipoDoc"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Exonera_Tipo", "PrefacProf_Exonera_Tipo"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Exonera_NumDoc", "PrefacProf_Exonera_NumDoc"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Exonera_Nombre", "PrefacProf_Exonera_Nombre"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Exonera_Fecha", "PrefacProf_Exonera_Fecha"))
            command.Selected(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Exonera_Porcentaje", "PrefacProf_Exonera_Porcentaje"))
            command.From(New AccesoDatos.TFrom("PV_" & _Cols.Tipo.ToString & "_Encabezado", "A", True))
            command.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            command.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            command.Where(New AccesoDatos.TField("A", _Cols.Tipo.ToString & "_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Prefactura_Id))
            ' Prefacturas read their real proforma link, discount percentage, services, route and
            ' in-use columns.
            If _Cols.Tipo = AccesoTablas.tipoFactura.Prefactura Then
                command.Selected(New AccesoDatos.TField("A", "Proforma_Id"))
                command.Selected(New AccesoDatos.TField("A", "Prefactura_Porc_Descuento", "PrefacProf_Porc_Descuento"))
                command.Selected(New AccesoDatos.TField("A", "Prefactura_Estado", "PrefacProf_Estado"))
                command.Selected(New AccesoDatos.TField("A", "Prefactura_Servicios", "PrefacProf_Servicios"))
                command.Selected(New AccesoDatos.TField("A", "Prefactura_Cliente"))
                command.Selected(New AccesoDatos.TField("A", "Prefactura_Cliente_Ruta", "PrefacProf_Cliente_Ruta"))

                command.Selected(New AccesoDatos.TField("A", "Prefactura_En_Uso", "En_Uso"))
                command.Selected(New AccesoDatos.TField("A", "Prefactura_Usuario_Usa", "Usuario_Usa"))
                command.Selected(New AccesoDatos.TField("A", "Prefactura_Fecha_Uso", "Fecha_Uso"))
            Else
                ' Proformas have none of those columns, so constants fill the same aliases:
                ' Proforma_Id 0, discount and services as 0 cast to Money, and Estado as the
                ' literal "GU". Consumers can then read every alias without checking the type.
                command.Selected(New AccesoDatos.TValue(0, "Proforma_Id"))
                command.Selected(New AccesoDatos.TCast(New AccesoDatos.TValue(0), AccesoDatos.TypeField.Money, "PrefacProf_Porc_Descuento"))
                command.Selected(New AccesoDatos.TValue("GU", "PrefacProf_Estado"))
                command.Selected(New AccesoDatos.TCast(New AccesoDatos.TValue(0), AccesoDatos.TypeField.Money, "PrefacProf_Servicios"))
                command.Selected(New AccesoDatos.TField("A", "Proforma_Cliente"))
                command.Selected(New AccesoDatos.TField("A", "Proforma_Cliente_Ruta", "PrefacProf_Cliente_Ruta"))

                ' The client filter is added only for proformas, and only when _Verificar_Cliente
                ' is set. A proforma belonging to another client then returns no row.
                If _Verificar_Cliente Then
                    command.Where(New AccesoDatos.TField("A", "Cliente_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Cliente_Id))
                End If

            End If

            If command.Open Then
                ' Zero rows is treated as not found rather than as an error, so it is not logged
                ' through MENSAJES.
                If command.RowCount > 0 Then
                    'Cargo los datos al _Data
                    _Eof = False
                    ' Clear runs only after a row is found, so a miss or a failed query leaves the
                    ' previous _Data untouched.
                    Clear()
                    command.Data.TableName = "Encabezado"
                    _Data.Tables.Add(command.Data)
                    'cargo las columnas 
                    If _Cols.Tipo = AccesoTablas.tipoFactura.Prefactura Then
                        ' Only prefacturas call Record_Load, and they call it after the header
                        ' table is already in _Data.
                        Record_Load()
                    End If
                    ' The child tables are appended in a fixed order after "Encabezado". Code that
                    ' reads _Data positionally depends on this order.
                    _Data.Tables.Add(Determinar_Detalle())
                    _Data.Tables.Add(Determinar_Bonificaciones())
                    _Data.Tables.Add(Determinar_Descuentos())
                    _Data.Tables.Add(Determinar_Gasto())
                    _Data.Tables.Add(Determinar_Articulo_Gasto())
                    _Data.Tables.Add(Determinar_Impuestos())
                    _Data.Tables.Add(Determinar_Promociones())
                    _Data.Tables.Add(Determinar_Servicios())
                    _Data.Tables.Add(Determinar_Servicio_Impuesto())

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A query failure returns False without changing _Eof, _Data or _Cols.
                MENSAJES.Metodos.Save_Msg(Me, command.MSG_Error, "ListKey")
                _MsgError = command.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

#Region "Funciones"

    ''' <summary>
    ''' Left-pads pCodigo with zeros to seven digits, puts pPrefijo in front and converts the result
    ''' back to Integer. For example, prefix 1 and code 42 give "0000042", then "10000042", then
    ''' 10000042. A code longer than seven digits gets no padding or prefix and comes back
    ''' unchanged. If the combined digits exceed Integer's range (for example prefix 300 with code 5
    ''' gives "3000000005"), CInt throws and the catch returns pCodigo as is.
    ''' </summary>
    Public Function AgregarFormato_Codigo(pPrefijo As Integer, pCodigo As Integer) As Integer
        Dim Resultado As Integer = 0
        Dim Codigo As String = ""
        Dim Formato As Integer = 7
        Dim i As Integer

        Try

            Codigo = pCodigo.ToString

            If pCodigo.ToString.Length <= Formato Then
                ' The loop adds Formato minus the current length zeros. A code of length 7 gets
                ' none, so 1234567 with prefix 1 becomes 11234567.
                For i = Len(pCodigo.ToString) To Formato - 1
                    Codigo = "0" & Codigo
                Next
                Codigo = pPrefijo.ToString & Codigo
            End If
            ' When the padding branch was skipped, Codigo is still pCodigo's own text, so the
            ' conversion returns the same value.
            Resultado = CInt(Codigo)
        Catch ex As Exception
            Resultado = pCodigo
        End Try

        Return Resultado
    End Function

#End Region

#End Region
End Class
