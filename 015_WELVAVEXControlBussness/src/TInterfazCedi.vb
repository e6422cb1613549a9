' Builds empty DataTables with fixed column schemas for movement and purchase-order headers and
' details, and runs the mass send of CEDI documents to a third-party interface. Three builders
' share GenerarTabla, which adds columns grouped by type, while the order-detail table is built
' column by column. The two sending methods work on the connection of _Transaccion, report
' failures as a returned message string instead of throwing, and close that connection in Finally.
' Interfaz_Tercero_Enviar_Masivo_Nuevo reads the branch's CEDI settings row, checks it, packs its
' values into credentials and hands them to the sender that matches the interface type.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.SAP
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.INVENTARIO
Imports WELVAVEX.EXPRESS
Imports WELVAVEX.PRECIO
Imports WELVAVEX.MENSAJES
Imports Newtonsoft.Json
Imports WELVAVEX.InterfazCedi
#End Region

Partial Public Class TInterfazCedi
    Inherits TControlBusiness

    Public Sub New()
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.LD)
    End Sub

    ''' <summary>
    ''' An empty table of the given name with the columns of each type, in the order given.
    ''' </summary>
    Private Function GenerarTabla(pNombre As String, pEnteros As String(), pTextos As String(), pDecimales As String(), pFechas As String(), pLogicos As String()) As DataTable
        ' Columns are added group by group: integers, strings, doubles, dates, then booleans. A
        ' table's column order therefore follows type first and array position second. An empty
        ' array adds nothing, and a name that appears twice in any of the arrays makes Columns.Add
        ' throw a DuplicateNameException.
        Dim lTabla As New DataTable(pNombre)
        ' Each name array is paired with the CLR type its columns get. The pDecimales columns
        ' become Double, not Decimal.
        For Each lColumnas As KeyValuePair(Of String(), Type) In {New KeyValuePair(Of String(), Type)(pEnteros, GetType(Integer)),
                                                                  New KeyValuePair(Of String(), Type)(pTextos, GetType(String)),
                                                                  New KeyValuePair(Of String(), Type)(pDecimales, GetType(Double)),
                                                                  New KeyValuePair(Of String(), Type)(pFechas, GetType(DateTime)),
                                                                  New KeyValuePair(Of String(), Type)(pLogicos, GetType(Boolean))}
            For Each lNombre As String In lColumnas.Key
                lTabla.Columns.Add(New DataColumn(lNombre, lColumnas.Value))
            Next
        Next
        Return lTabla
    End Function

    ''' <summary>The "Encabezado" table part 025 TMovimiento.Insert reads.</summary>
    Public Function GenerarTablaMovimientoEncabezado() As DataTable
        ' The result has 29 columns: 12 Integer, 3 String, 3 Double, 7 DateTime and 4 Boolean,
        ' with Emp_Id first and Mov_Calc_Costo_Promedio last.
        Return GenerarTabla("Encabezado",
                            {"Emp_Id", "Suc_Id", "Bodega_Id", "Mov_Id", "Tipo_Id", "Usuario_Id", "Suc_Destino", "Bodega_Destino", "Mov_Tipo_Ajuste", "Mov_Usuario_Aplica", "Mov_Usuario_Anula", "Mov_Usuario_Recibe"},
                            {"Mov_Comentario", "Mov_Estado", "Mov_Origen"},
                            {"Mov_Subtotal", "Mov_Total", "Mov_Precio_Total"},
                            {"Mov_Fecha", "Mov_Fecha_Aplicado", "Mov_Fecha_Anulado", "Mov_Fecha_Despachado", "Mov_Fecha_Impreso", "Mov_Fecha_Ingreso", "Mov_Fecha_Recibido"},
                            {"Mov_Utilizado", "Mov_Interbodega", "Mov_Aplicar_Consignacion", "Mov_Calc_Costo_Promedio"})
    End Function

    ''' <summary>The "Detalle" table part 025 TMovimiento.Insert reads.</summary>
    Public Function GenerarTablaMovimientoDetalle() As DataTable
        ' The result has 23 columns: 6 Integer, 4 String, 11 Double, 1 DateTime and 1 Boolean.
        ' Because of the grouping, Detalle_Bulto is sixth and Articulo_Id (a String here) is
        ' seventh.
        Return GenerarTabla("Detalle",
                            {"Emp_Id", "Suc_Id", "Bodega_Id", "Mov_Id", "Detalle_Id", "Detalle_Bulto"},
                            {"Articulo_Id", "Articulo_Codigo_Principal", "Articulo_Nombre", "Detalle_Estado"},
                            {"Detalle_Cantidad", "Detalle_Cantidad_Consignacion", "Detalle_Cantidad_Firme", "Detalle_Cantidad_Rec", "Detalle_Exceso", "Detalle_Costo_Unitario", "Detalle_Costo_Unitario_Ant", "Detalle_Costo_Bruto_Unitario", "Detalle_Costo_Bruto_Anterior", "Detalle_Precio_Unitario", "Detalle_SubTotal"},
                            {"Detalle_Fecha"},
                            {"Articulo_Decimales"})
    End Function

    ''' <summary>The "Encabezado" table part 025 TOrdenLocal.Insert reads, beside GenerarTablaOrdenDetalle.</summary>
    Public Function GenerarTablaOrdenEncabezado() As DataTable
        ' The result has 29 columns: 12 Integer, 3 String, 8 Double, 4 DateTime and 2 Boolean,
        ' ending with Orden_Consignacion and Prov_distribuye.
        Return GenerarTabla("Encabezado",
                            {"Emp_Id", "Suc_Id", "Bodega_Id", "Orden_Id", "Prov_Id", "Agencia_Id", "Orden_Usuario_Crea", "Orden_Usuario_Aplica", "Orden_Usuario_Anula", "Orden_Numero_Compra_Dirigida", "Orden_Tipo_Transito", "Orden_Dias_Descuento_Financiero"},
                            {"Orden_Observacion", "Orden_Estado", "Orden_Estado_Interfaz"},
                            {"Orden_Descuento_Global", "Orden_Costo_Bruto", "Orden_Descuento", "Orden_Impuesto", "Orden_Gasto", "Orden_Bonificacion_Monto", "Orden_Costo_Neto", "Orden_Descuento_Financiero"},
                            {"Orden_Fecha_Crea", "Orden_Fecha_Aplica", "Orden_Fecha_Anula", "Orden_Fecha_Entrada_Estimada"},
                            {"Orden_Consignacion", "Prov_distribuye"})
    End Function

    ''' <summary>
    ''' This table is built column by column, so its 45 columns stay in exactly the listed order,
    ''' with string and boolean columns mixed among the numbers. It also includes an Int16 column,
    ''' which GenerarTabla has no group for.
    ''' </summary>
    Public Function GenerarTablaOrdenDetalle() As DataTable
        ' The variable is typed Object, so each Columns.Add call is resolved at run time. The
        ' Return converts the object back to DataTable.
        Dim lTabla As Object = New DataTable("Detalle")

        lTabla.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
        lTabla.Columns.Add(New DataColumn("Articulo_Codigo_Principal", Type.GetType("System.String")))
        lTabla.Columns.Add(New DataColumn("Codigo_Parte", Type.GetType("System.String")))
        lTabla.Columns.Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
        lTabla.Columns.Add(New DataColumn("Detalle_Transito", Type.GetType("System.Boolean")))
        lTabla.Columns.Add(New DataColumn("Detalle_Fecha", Type.GetType("System.DateTime")))
        lTabla.Columns.Add(New DataColumn("Detalle_Bulto", Type.GetType("System.Int32")))
        lTabla.Columns.Add(New DataColumn("Detalle_Factor_Empaque", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Empaques", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Cancelado", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Recibido", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Sugerido", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Bonifica", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Factor_Unitario", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Costo_Bruto", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Original", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Porc_Descuento", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Descuento", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Porc_ProntoPago", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_ProntoPago", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Costo_Neto", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Porc_Impuesto", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Impuesto", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Gasto", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Bonificacion_Monto", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_SubTotal_Bruto", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_SubTotal_Neto", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Total", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Estado", Type.GetType("System.String")))
        lTabla.Columns.Add(New DataColumn("Detalle_Pedido_Esp", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Demanda", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Existencia", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Articulo_Decimales", Type.GetType("System.Boolean")))
        ' Temporada_Cantidad is the only Int16 column among the tables built here.
        lTabla.Columns.Add(New DataColumn("Temporada_Cantidad", Type.GetType("System.Int16")))
        lTabla.Columns.Add(New DataColumn("Detalle_Bonifica_CalcIV", Type.GetType("System.Boolean")))
        lTabla.Columns.Add(New DataColumn("Detalle_Cantidad_Transito", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("Detalle_Fecha_Ultima_Compra", Type.GetType("System.DateTime")))
        lTabla.Columns.Add(New DataColumn("Detalle_Cantidad_Ultima_Compra", Type.GetType("System.Double")))
        lTabla.Columns.Add(New DataColumn("AxPA_Costo", Type.GetType("System.Double")))

        Return lTabla
    End Function

    ''' <summary>
    ''' Lists the queued documents with ListParametros and copies each row's keys into lCedis.Cols.
    ''' Cols is overwritten on every pass, so after the loop it holds only the last row. The result
    ''' is an empty string unless the listing fails (then MSG_Error is returned) or an exception
    ''' occurs (then its message is returned).
    ''' </summary>
    Public Function Interfaz_Tercero_Enviar_Masivo(pConexion As String) As String
        Dim lMsg As String = String.Empty

        Try
            Dim lCedis As New TCediInterfazColaEnvio(_Transaccion.Conexion)

            If Not lCedis.ListParametros() Then
                lMsg = lCedis.MSG_Error
            Else
                ' Only the first table of the listing result is read.
                For Each lRow As DataRow In lCedis.Data.Tables(0).Rows
                    With lCedis.Cols
                        ' CInt, CStr and CDate throw on a DBNull field. That exception stops the
                        ' loop at that row and its message becomes the result.
                        .Cola_Id = CInt(lRow("Cola_Id"))
                        .Emp_Id = CInt(lRow("Emp_Id"))
                        .Suc_Id = CInt(lRow("Suc_Id"))
                        .Bodega_Id = CInt(lRow("Bodega_Id"))
                        .Documento_Id = CInt(lRow("Documento_Id"))
                        .Documento_Tipo = CStr(lRow("Documento_Tipo"))
                        .Cola_Fecha = CDate(lRow("Cola_Fecha"))

                        If lRow("Interfaz_Cedi_Tipo") = ListaTipoInterfazCedi.SELTAVEX.ToString Then
                        End If
                    End With
                Next
            End If

        Catch ex As Exception
            ' Unlike Interfaz_Tercero_Enviar_Masivo_Nuevo, this method returns the message without
            ' passing the exception to Metodos.Save_Msg.
            lMsg = ex.Message
        Finally
            ' The connection is closed whether the listing succeeded, failed or threw.
            If Not IsNothing(_Transaccion.Conexion) Then
                _Transaccion.Conexion.Close()
            End If
        End Try

        Return lMsg
    End Function

    ''' <summary>
    ''' Each configuration problem is raised as an exception with a specific Spanish message. The
    ''' Catch turns it into the return value, so a caller tells success from failure only by the
    ''' text returned.
    ''' </summary>
    Public Function Interfaz_Tercero_Enviar_Masivo_Nuevo(pConexion As String) As String
        Dim lMsg As String = String.Empty

        Try
            Dim lSuc_CediInterfaz As New TCediInterfazMasiva(_Transaccion.Conexion)

            ' A False result is turned into an exception that carries the loader's own MSG_Error
            ' text.
            If lSuc_CediInterfaz.ListKey_Sucursal_Cedi_Nuevo() = False Then
                Throw New Exception(lSuc_CediInterfaz.MSG_Error)
            End If

            ' Only row 0 of Sucursal_Cedi_Interfaz is used; any further rows are ignored.
            If lSuc_CediInterfaz.Data.Tables("Sucursal_Cedi_Interfaz").Rows.Count <= 0 Then
                Throw New Exception("Error al obtener el CEDI con interfaz tercero")
            End If

            Dim lRow As DataRow
            lRow = lSuc_CediInterfaz.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0)

            ' Interfaz_Tercero must be exactly "SI". Any other value, including a different case,
            ' stops the send.
            If lRow.Item("Interfaz_Tercero") <> "SI" Then
                Throw New Exception("La sucursal cedi no aplicar interfaz tercero")
            End If

            ' These four DBNull checks guard the CType(..., String) conversions below, which would
            ' throw an InvalidCastException on a DBNull field. If the checks are reordered or
            ' removed, that generic cast error replaces the specific message.
            If IsDBNull(lRow("Interfaz_Url")) Then
                Throw New Exception("La sucursal cedi no tiene una url definida para la interfaz")
            End If

            If IsDBNull(lRow("Interfaz_Tercero_Base_Datos")) Then
                Throw New Exception("La sucursal cedi no tiene una base de datos definida para la interfaz")
            End If

            If IsDBNull(lRow("Interfaz_Tercero_Usuario")) Then
                Throw New Exception("La sucursal cedi no tiene un usuario definido para la interfaz")
            End If

            If IsDBNull(lRow("Interfaz_Tercero_Contrasena")) Then
                Throw New Exception("La sucursal cedi no tiene una contraseña definida para la interfaz")
            End If

            ' Only "SQL" and "SELTAVEX" pass this check, and an enum's ToString returns its member
            ' name, so the Select below always matches one case. A new interface type must be
            ' added both here and there, or the call returns an empty message without sending
            ' anything.
            If (Not (lRow("Interfaz_Cedi_Tipo") = "SQL")) And (Not (lRow("Interfaz_Cedi_Tipo") = "SELTAVEX")) Then
                Throw New Exception("El tipo de interfaz tercero para el cedi no aplica")
            End If

            ' The credentials are filled from the same row 0 that lRow refers to.
            Dim lCredenciales As New InterfazCedi.Models.CredencialesOracle

            ' Only a DBNull field is rejected above; an empty Url or user string passes through to
            ' the sender unchanged.
            lCredenciales.Url = CType(lSuc_CediInterfaz.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0).Item("Interfaz_Url"), String)
            lCredenciales.DataSource = CType(lSuc_CediInterfaz.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0).Item("Interfaz_Tercero_Base_Datos"), String)
            lCredenciales.User_LORLEREN = CType(lSuc_CediInterfaz.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0).Item("Interfaz_Tercero_Usuario"), String)
            lCredenciales.Password_LORLEREN = CType(lSuc_CediInterfaz.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0).Item("Interfaz_Tercero_Contrasena"), String)

            ' The credentials are passed only to the SELTAVEX sender; the SQL sender takes no
            ' arguments.
            Select Case lSuc_CediInterfaz.Data.Tables("Sucursal_Cedi_Interfaz").Rows(0).Item("Interfaz_Cedi_Tipo")
                Case ListaTipoInterfazCedi.SELTAVEX.ToString()
                    lMsg = Interfaz_Tercero_Enviar_Masivo_SELTAVEX(lCredenciales)
                Case ListaTipoInterfazCedi.SQL.ToString()
                    lMsg = Interfaz_Tercero_Enviar_Masivo_SQL()
            End Select

        Catch ex As Exception
            ' The exception is handed to Metodos.Save_Msg before its message becomes the result.
            Metodos.Save_Msg(ex)
            lMsg = ex.Message
        Finally
            ' The connection is closed after the chosen sender returns, and also on every error
            ' path.
            If Not IsNothing(_Transaccion.Conexion) Then
                _Transaccion.Conexion.Close()
            End If
        End Try

        ' The result is the selected sender's message, or the text of the first failed check or
        ' exception.
        Return lMsg
    End Function
End Class
