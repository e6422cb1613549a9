' Private helpers of TDistribucion that persist, load and apply one distribution record,
' identified by the key trio Emp_id, Suc_id and Dist_id read from the shared _Cols state, which
' must be filled before any of them is called. Header changes are direct updates of
' Inv_Dist_Encabezado, while the article lines (Inv_Dist_Detalle_Art) and the destination lines
' (Inv_Dist_Detalle_Ped) are rewritten by deleting every row for the key and then inserting again.
' Applying runs a stored procedure and hands the client lines to Distribuye_Clientes. All commands
' share _Transaccion.Conexion, and failures are reported by returning False or Nothing after
' logging through Save_Msg and setting _MsgError. The Crear_Tabla_* builders produce an empty
' six-table DataSet schema.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Comunicacion.TCliente
Imports WELVAVEX.Parametros.TParametros
Imports WELVAVEX.Facturacion.TFacturacion
Imports System.ServiceModel

Partial Public Class TDistribucion
    Inherits TManagerTable

#Region "Metodos Privados"

#Region "Modificar"


    ''' <summary>
    ''' Writes the editable header fields of the distribution row matching the three-part key and
    ''' returns True when the update executes. A False return means the reason is in _MsgError and
    ''' has already been logged.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            Dim Upd As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Upd.Table = "Inv_Dist_Encabezado"
            ' The status column is written only when the new status is "GU". Any other value of
            ' _Cols.Estado leaves the stored status untouched, so this path cannot move a record
            ' into another state; Modificar_Aplicar_Encabezado is the path that always writes it.
            If _Cols.Estado = "GU" Then
                Upd.SetValue("Dist_Estado", New TValue(_Cols.Estado))
            End If
            Upd.SetValue("Dist_Comentario", New TValue(_Cols.Comentario))
            Upd.SetValue("Dist_Porcentaje", New TValue(_Cols.Porcentaje))
            Upd.SetValue("Dist_Politica", New TValue(_Cols.Politica))
            Upd.SetValue("Boleta_tipo", New TValue(_Cols.tipo))
            Upd.SetValue("Boleta_id", New TValue(_Cols.Boleta_id))
            ' Creation date and user are rewritten here from _Cols, so _Cols must still carry the
            ' stored values or they will be overwritten.
            Upd.SetValue("Dist_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
            Upd.SetValue("Dist_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            Upd.SetValue("Dist_usuario_Crea", New TValue(_Cols.Usuario_Crea))
            Upd.SetValue("Dist_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            Upd.SetValue("Prov_Distribuye", New TValue(_Cols.Prov_Distribuye))
            Upd.SetValue("Dist_Fecha_PreDistribucion", New TValue(_Cols.Fecha_PreDistribucion))
            ' The three Where calls filter on Emp_id, Suc_id and Dist_id together, so only the one
            ' header with this full key is affected; if no row matches, the outcome depends on how
            ' TUpdate.Execute reports zero affected rows.
            Upd.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            Upd.Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
            Upd.Where(New TField("Dist_id"), , New TValue(_Cols.Dist_id))
            ' The Execute result alone decides success; the message is copied into _MsgError so
            ' callers can show it after a False return.
            If Upd.Execute Then
                Modificar_Encabezado = True
            Else
                Save_Msg(Me, Upd.MSG_Error, "Modificar_Encabezado")
                _MsgError = Upd.MSG_Error
                Modificar_Encabezado = False
            End If
        Catch ex As Exception
            ' Exceptions are swallowed and turned into a False return, so callers must check the
            ' result rather than rely on Try blocks of their own.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modificar_Encabezado = False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the article lines by deleting all of them for the key and then calling
    ''' Insertar_Detalle. If the delete fails, the insert is never attempted, so old lines are not
    ''' duplicated by a second insert.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            ' The delete must run first; inserting without it would add rows next to the existing
            ' ones for the same key.
            If Borrar_Detalle() Then
                Modificar_Detalle = Insertar_Detalle()
            Else
                Modificar_Detalle = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modificar_Detalle = False
        End Try
    End Function

    ''' <summary>
    ''' Same delete-then-insert replacement as Modificar_Detalle, but for the destination lines in
    ''' Inv_Dist_Detalle_Ped, through Borrar_Distribucion and Insertar_Distribucion.
    ''' </summary>
    Private Function Modificar_Distribucion() As Boolean
        Try
            If Borrar_Distribucion() Then
                Modificar_Distribucion = Insertar_Distribucion()
            Else
                Modificar_Distribucion = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modificar_Distribucion = False
        End Try
    End Function
#End Region

#Region "Borrar"
    ''' <summary>
    ''' Deletes the header row for the key. It does not touch either detail table, so callers that
    ''' remove a whole distribution must also call Borrar_Detalle and Borrar_Distribucion.
    ''' </summary>
    Private Function Borrar_Encabezado() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Inv_Dist_Encabezado"
            Del.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            Del.Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
            Del.Where(New TField("Dist_id"), , New TValue(_Cols.Dist_id))
            If Del.Execute Then
                Borrar_Encabezado = True
            Else
                Save_Msg(Me, Del.MSG_Error, "Borrar_Encabezado")
                _MsgError = Del.MSG_Error
                Borrar_Encabezado = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Borrar_Encabezado = False
        End Try
    End Function

    ''' <summary>
    ''' Removes every article line of the distribution. Zero matching rows is treated the same as
    ''' success, as far as TDelete.Execute reports it, which lets Modificar_Detalle work on a record
    ''' that has no lines yet.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Inv_Dist_Detalle_Art"
            Del.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            Del.Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
            Del.Where(New TField("Dist_id"), , New TValue(_Cols.Dist_id))
            If Del.Execute Then
                Borrar_Detalle = True
            Else
                Save_Msg(Me, Del.MSG_Error, "Borrar_Detalle")
                _MsgError = Del.MSG_Error
                Borrar_Detalle = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Borrar_Detalle = False
        End Try
    End Function

    ''' <summary>
    ''' Removes every destination line of the distribution regardless of its Tipo, so client rows
    ''' (Tipo 1) and any other kind are all rebuilt by the following Insertar_Distribucion.
    ''' </summary>
    Private Function Borrar_Distribucion() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Inv_Dist_Detalle_Ped"
            Del.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            Del.Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
            Del.Where(New TField("Dist_id"), , New TValue(_Cols.Dist_id))
            If Del.Execute Then
                Borrar_Distribucion = True
            Else
                Save_Msg(Me, Del.MSG_Error, "Borrar_Distribucion")
                _MsgError = Del.MSG_Error
                Borrar_Distribucion = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Borrar_Distribucion = False
        End Try
    End Function
#End Region

#Region "Cargar"


    ''' <summary>
    ''' Returns the article lines of the distribution together with each article's name, or Nothing
    ''' when the query fails or finds no lines. Both Nothing cases set _MsgError, but only a query
    ''' failure is logged through Save_Msg.
    ''' </summary>
    Private Function Cargar_Detalle() As DataTable
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Articulo_Id"))
            Qry.Selected(New TField("B", "Articulo_Nombre"))
            Qry.Selected(New TField("A", "Detalle_Cantidad"))
            Qry.Selected(New TField("A", "Detalle_Cantidad_Dist"))
            ' Detalle_Cantidad_Dist is selected a second time under the alias Detalle_Disponible,
            ' so each row starts with the available quantity equal to the distributed one. For
            ' example, a stored 40 gives both columns 40, and the caller can then adjust the copy
            ' without losing the original.
            Qry.Selected(New TField("A", "Detalle_Cantidad_Dist", "Detalle_Disponible"))

            Qry.From(New TFrom("Inv_Dist_Detalle_Art", "A", True))
            Qry.From(New TFrom("Articulo_Info", "B", True))
            Qry.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_id))
            Qry.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_id))
            Qry.Where(New TField("A", "Dist_Id"), , New TValue(_Cols.Dist_id))
            ' These two conditions join Articulo_Info to the detail by company and article, so an
            ' article line with no matching Articulo_Info row for the same Emp_Id is left out of
            ' the result.
            Qry.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Qry.Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))
            If Qry.Open Then
                ' An empty result is turned into Nothing with the message "No hay artículos", so a
                ' caller never receives an empty DataTable from this method.
                If Qry.RowCount > 0 Then
                    Cargar_Detalle = Qry.Data
                Else
                    _MsgError = "No hay artículos"
                    Cargar_Detalle = Nothing
                End If
            Else
                Save_Msg(Me, Qry.MSG_Error, "Cargar_Detalle")
                _MsgError = Qry.MSG_Error
                Cargar_Detalle = Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Cargar_Detalle = Nothing
        End Try
    End Function
#End Region

#Region "Aplicar"

    ''' <summary>
    ''' Header update used when the distribution is applied. Unlike Modificar_Encabezado, it always
    ''' writes Dist_Estado and leaves Dist_Politica, Dist_Fecha_Crea and Dist_usuario_Crea as
    ''' stored, so the creation data survive the apply step.
    ''' </summary>
    Private Function Modificar_Aplicar_Encabezado() As Boolean
        Try
            Dim Upd As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Upd.Table = "Inv_Dist_Encabezado"
            ' _Cols.Estado is written unconditionally here, so it must already hold the applied
            ' status before this call.
            Upd.SetValue("Dist_Estado", New TValue(_Cols.Estado))
            Upd.SetValue("Dist_Comentario", New TValue(_Cols.Comentario))
            Upd.SetValue("Dist_Porcentaje", New TValue(_Cols.Porcentaje))
            Upd.SetValue("Boleta_tipo", New TValue(_Cols.tipo))
            Upd.SetValue("Boleta_id", New TValue(_Cols.Boleta_id))
            Upd.SetValue("Dist_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            Upd.SetValue("Dist_Usuario_aplica", New TValue(_Cols.Usuario_Aplica))
            Upd.SetValue("Prov_Distribuye", New TValue(_Cols.Prov_Distribuye))
            Upd.SetValue("Dist_Fecha_PreDistribucion", New TValue(_Cols.Fecha_PreDistribucion))
            Upd.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            Upd.Where(New TField("Suc_id"), , New TValue(_Cols.Suc_id))
            Upd.Where(New TField("Dist_id"), , New TValue(_Cols.Dist_id))
            If Upd.Execute Then
                Modificar_Aplicar_Encabezado = True
            Else
                Save_Msg(Me, Upd.MSG_Error, "Modificar_Aplicar_Encabezado")
                _MsgError = Upd.MSG_Error
                Modificar_Aplicar_Encabezado = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modificar_Aplicar_Encabezado = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure Inv_Distribucion_Aplicar for the current distribution, passing the
    ''' applying user, and returns whether it executed. Any work the procedure does happens on the
    ''' shared connection.
    ''' </summary>
    Private Function Aplicar_Dist_Suc() As Boolean
        Try
            Dim SP_Dist_Suc_Aplicar As New TStoreProcedure(_Transaccion.Conexion)
            SP_Dist_Suc_Aplicar.SpName = "Inv_Distribucion_Aplicar"
            ' The parameters are positional, so the order company, branch, distribution and then
            ' applying user must match the procedure's parameter list. Reordering these calls
            ' would pass values into the wrong parameters.
            SP_Dist_Suc_Aplicar.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
            SP_Dist_Suc_Aplicar.Param(New TValue(_Cols.Suc_id), TTipoParamSP.Input)
            SP_Dist_Suc_Aplicar.Param(New TValue(_Cols.Dist_id), TTipoParamSP.Input)
            SP_Dist_Suc_Aplicar.Param(New TValue(_Cols.Usuario_Aplica), TTipoParamSP.Input)
            If SP_Dist_Suc_Aplicar.Execute Then
                Aplicar_Dist_Suc = True
            Else
                Save_Msg(Me, SP_Dist_Suc_Aplicar.MSG_Error, "Aplicar_Dist")
                _MsgError = SP_Dist_Suc_Aplicar.MSG_Error
                Aplicar_Dist_Suc = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Aplicar_Dist_Suc = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the destination lines of type 1 for the distribution and passes them to
    ''' Distribuye_Clientes. The result follows that method's return when the query opens, and is
    ''' False with _MsgError set when the query itself fails.
    ''' </summary>
    Private Function Aplicar_Dist_Clientes() As Boolean
        Try
            Dim Qry_Clientes As New TQuery(_Transaccion.Conexion)
            ' The aliases Cliente, Articulo and Cantidad are the column names in the DataTable
            ' given to Distribuye_Clientes; renaming them changes what that method receives.
            Qry_Clientes.Selected(New TField("A", "Destino", "Cliente"))
            Qry_Clientes.Selected(New TField("A", "Articulo_Id", "Articulo"))
            Qry_Clientes.Selected(New TField("A", "Detalle_Cantidad", "Cantidad"))
            Qry_Clientes.From(New TFrom("Inv_Dist_Detalle_Ped", "A", True))
            Qry_Clientes.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_id))
            Qry_Clientes.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_id))
            Qry_Clientes.Where(New TField("Dist_ID"), , New TValue(_Cols.Dist_id))
            ' Only rows with Tipo 1 are sent to client distribution; rows with any other Tipo
            ' value are not read here.
            Qry_Clientes.Where(New TField("Tipo"), , New TValue(1))
            If Qry_Clientes.Open Then
                ' There is no row-count check, so a query that opens with zero rows still calls
                ' Distribuye_Clientes with an empty table.
                If Distribuye_Clientes(Qry_Clientes.Data) Then
                    Aplicar_Dist_Clientes = True
                Else
                    Aplicar_Dist_Clientes = False
                End If
            Else
                Save_Msg(Me, Qry_Clientes.MSG_Error, "Aplicar_Dist_Clientes")
                _MsgError = Qry_Clientes.MSG_Error
                Aplicar_Dist_Clientes = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Aplicar_Dist_Clientes = False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds the empty "Encabezado" table schema, with one row's worth of header columns and fixed
    ''' .NET types. Callers fill it by column name, so values must convert to these types when
    ''' assigned, for example a numeric total into a Decimal column.
    ''' </summary>
    Private Function Crear_Tabla_Encabezado() As DataTable
        Dim Dt As New DataTable("Encabezado")

        ' Type.GetType with a full "System.*" name resolves to the core types Int16, Int32,
        ' DateTime, String, Boolean and Decimal used throughout these builders.
        Dt.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int16")))
        Dt.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int16")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Id", Type.GetType("System.Int32")))
        Dt.Columns.Add(New DataColumn("Cliente_Id", Type.GetType("System.Int32")))
        Dt.Columns.Add(New DataColumn("Taller_Id", Type.GetType("System.Int16")))
        Dt.Columns.Add(New DataColumn("Reparacion_Id", Type.GetType("System.Int32")))
        Dt.Columns.Add(New DataColumn("Usuario_Id", Type.GetType("System.Int16")))
        Dt.Columns.Add(New DataColumn("Vendedor_Id", Type.GetType("System.Int16")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Fecha", Type.GetType("System.DateTime")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Fecha_Vencimiento", Type.GetType("System.DateTime")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Observacion", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Nota_Encabezado", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Nota_Pie", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Credito", Type.GetType("System.Boolean")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Articulos", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Costo", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Exento", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Gravado", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Subtotal", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Descuento", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Impuesto", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Total", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Estado", Type.GetType("System.String")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Porc_Descuento", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Servicios", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Costo_Bonificacion", Type.GetType("System.Decimal")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Transporte", Type.GetType("System.Boolean")))
        Dt.Columns.Add(New DataColumn("PrefacProf_Transporte_Fecha", Type.GetType("System.DateTime")))
        Dt.Columns.Add(New DataColumn("Proforma_Id", Type.GetType("System.Int32")))
        Dt.Columns.Add(New DataColumn("Prefactura_Cliente", Type.GetType("System.String")))

        Return Dt
    End Function

    ''' <summary>
    ''' Schema for the per-article discounts. Articulo_Id is a String here, matching the String
    ''' Articulo_Id of the Detalle table, so rows can be matched by that value.
    ''' </summary>
    Private Function Crear_Tabla_Descuentos() As DataTable
        Dim Dt As New DataTable("Descuentos")

        Dt.Columns.Add("Articulo_Id", Type.GetType("System.String"))
        Dt.Columns.Add("Descuento_Id", Type.GetType("System.Int16"))
        Dt.Columns.Add("Nombre", Type.GetType("System.String"))
        Dt.Columns.Add("Porcentaje", Type.GetType("System.Decimal"))
        Dt.Columns.Add("Monto", Type.GetType("System.Decimal"))

        Return Dt
    End Function

    ''' <summary>
    ''' Schema for the per-article taxes: tax id and percentage keyed by the String article id.
    ''' </summary>
    Private Function Crear_Tabla_Impuestos() As DataTable
        Dim Dt As New DataTable("Impuestos")

        Dt.Columns.Add("Articulo_Id", Type.GetType("System.String"))
        Dt.Columns.Add("Impuesto_Id", Type.GetType("System.Int16"))
        Dt.Columns.Add("Porc", Type.GetType("System.Decimal"))

        Return Dt
    End Function

    ''' <summary>
    ''' Schema for the per-article promotions, with a type, promotion id, name and price.
    ''' </summary>
    Private Function Crear_Tabla_Promociones() As DataTable
        Dim Dt As New DataTable("Promociones")

        Dt.Columns.Add("Articulo_Id", Type.GetType("System.String"))
        Dt.Columns.Add("Tipo", Type.GetType("System.Int16"))
        Dt.Columns.Add("Promocion_Id", Type.GetType("System.Int16"))
        Dt.Columns.Add("Nombre", Type.GetType("System.String"))
        Dt.Columns.Add("Precio", Type.GetType("System.Decimal"))

        Return Dt
    End Function

    ''' <summary>
    ''' Builds the empty "Detalle" line schema. Detalle_Tipo_Linea and Detalle_Articulo_Principal
    ''' let one line refer to another line's article.
    ''' </summary>
    Private Function Crear_Tabla_Detalles() As DataTable
        Dim dt As New DataTable("Detalle")

        dt.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int16")))
        dt.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int16")))
        dt.Columns.Add(New DataColumn("Prefactura_Id", Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("Proforma_Id", Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int16")))
        dt.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("Detalle_Empaques", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_CantXEmp", Type.GetType("System.Int16")))
        dt.Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Cantidad_Comprometida", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Costo_Unitario", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Precio_Unitario", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Descuento_Monto", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Descuento_Porc", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Impuesto_Monto", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Impuesto_Porc", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Total", Type.GetType("System.Decimal")))
        dt.Columns.Add(New DataColumn("Detalle_Tipo_Linea", Type.GetType("System.Int16")))
        dt.Columns.Add(New DataColumn("Detalle_Articulo_Principal", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("Detalle_Porc_Precio_Sugerido", Type.GetType("System.Decimal")))

        Return dt
    End Function

    ''' <summary>
    ''' Schema for bonus lines. Its key columns use lowercase spellings such as Emp_id; DataTable
    ''' column lookup by name falls back to a case-insensitive match, so code using Emp_Id still
    ''' finds them.
    ''' </summary>
    Private Function Crear_Tabla_Bonificaciones() As DataTable
        Dim dt As New DataTable("Bonificaciones")
        dt.Columns.Add(New DataColumn("Emp_id", Type.GetType("System.Int16")))
        dt.Columns.Add(New DataColumn("Suc_id", Type.GetType("System.Int16")))
        dt.Columns.Add(New DataColumn("Prefactura_id", Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("Proforma_id", Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("Detalle_id", Type.GetType("System.Int16")))
        dt.Columns.Add(New DataColumn("Articulo_id", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("Detalle_Cant_Facturado", Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("Bonificacion_id", Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("Articulo_bono", Type.GetType("System.String")))
        dt.Columns.Add(New DataColumn("Detalle_Cant_bono", Type.GetType("System.Int32")))

        Return dt
    End Function

    ''' <summary>
    ''' Returns a new DataSet with the six empty tables in the order Encabezado, Detalle,
    ''' Descuentos, Impuestos, Promociones, Bonificaciones, so both index and table-name access are
    ''' fixed by these Add calls. Each call builds fresh tables, and that is required because a
    ''' DataTable that already belongs to one DataSet cannot be added to another.
    ''' </summary>
    Private Function CreaTablas() As DataSet
        Dim Ds As New DataSet
        Ds.Tables.Add(Crear_Tabla_Encabezado)
        Ds.Tables.Add(Crear_Tabla_Detalles)
        Ds.Tables.Add(Crear_Tabla_Descuentos)
        Ds.Tables.Add(Crear_Tabla_Impuestos)
        Ds.Tables.Add(Crear_Tabla_Promociones)
        Ds.Tables.Add(Crear_Tabla_Bonificaciones)

        Return Ds
    End Function

#End Region

End Class
