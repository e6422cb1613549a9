' Writes invoice-related rows over the shared transaction connection and builds an empty
' inventory-movement header schema. The express method reads the "FacturaExpress" table from
' _Data, links each express order to the current _Regalia_Id and then moves that order to the
' invoiced state. The delivered-document pair deletes rows by the invoice key, or inserts one row
' per row of _Data.Tables(0). Every failure is reported through _MsgError with a False return,
' never by rethrowing. All writes go through _Transaccion.Conexion, so they share whatever
' transaction the caller has open.
Option Strict Off
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos.Articulo
Imports WELVAVEX.Catalogos.General
Imports WELVAVEX.Inventario
Imports System.Math
Imports WELVAVEX.Catalogos.Cliente
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos.CambioPrecio
Imports WELVAVEX.Parametros
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Venta
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Financiero
Imports WELVAVEX.Catalogos.Cuentas
Imports WELVAVEX.Banco

Imports WELVAVEX.Catalogos.Kardex

Imports WELVAVEX.Catalogos.Orden
Imports WELVAVEX.Catalogos.CentroCosto

Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' For each express row, it inserts a link row and then marks that order invoiced before moving
    ''' to the next row. Any failure throws inside the Try, so the loop stops there, and the message
    ''' is prefixed before False is returned.
    ''' </summary>
    Protected Function Insertar_Express_Regalia(ByVal pUsuario_Id As Integer) As Boolean
        Dim rowDetalle As DataRow
        Dim Insertar As WELVAVEX.AccesoDatos.TInsert


        Try

            ' If _Data has no "FacturaExpress" table, nothing is written and the method still
            ' returns True.
            If _Data.Tables.Contains("FacturaExpress") Then

                Insertar = New TInsert(_Transaccion.Conexion)

                For Each rowDetalle In _Data.Tables("FacturaExpress").Rows
                    ' The builder is reused, so it is cleared first; without this, columns from
                    ' the previous row would still be in the insert.
                    Insertar.Clear()
                    Insertar.Table = "Exp_Regalia_Express"
                    Insertar.Into("Emp_Id", New TValue(rowDetalle("Emp_Id")))
                    Insertar.Into("Suc_Id", New TValue(rowDetalle("Suc_Id")))
                    Insertar.Into("Caja_Id", New TValue(rowDetalle("Caja_Id")))
                    ' Every row gets the same class-level _Regalia_Id rather than a value from the
                    ' row itself.
                    Insertar.Into("Regalia_Id", New TValue(_Regalia_Id))
                    Insertar.Into("CC_Id", New TValue(rowDetalle("CC_Id")))
                    Insertar.Into("Orden_Id", New TValue(rowDetalle("Orden_Id")))
                    Insertar.Into("Cierre_Id", New TValue(rowDetalle("Cierre_Id")))

                    If Not Insertar.Execute Then
                        ' The generated SQL is appended to the error text to help trace which
                        ' insert failed.
                        Throw New Exception(Insertar.MSG_Error & " " & Insertar.SQL)
                    End If

                    ' The order's state change runs right after its own insert. If it fails, rows
                    ' written in earlier iterations are not undone by this method.
                    If Not Express_Pasa_Orden_Estado_Facturada(CInt(rowDetalle("Emp_Id")), CInt(rowDetalle("CC_Id")), CLng(rowDetalle("Orden_Id")), pUsuario_Id) Then
                        ' _MsgError was set by the called method. The Catch block then prefixes
                        ' that same text with "FacturaExpressRegalia".
                        Throw New Exception(_MsgError)
                    End If

                Next

            End If

            Return True

        Catch ex As Exception
            _MsgError = "FacturaExpressRegalia " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes every delivered-document row that matches all five key values: company, document
    ''' type, branch, cash register and invoice.
    ''' </summary>
    Private Function Eliminar_Documentos_Entregados(ByVal pEmp_Id As Integer, ByVal pTipo As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Integer) As Boolean

        Dim Eliminar As WELVAVEX.AccesoDatos.TDelete

        Try

            Eliminar = New TDelete(_Transaccion.Conexion)
            With Eliminar

                .Table = "Factura_Documento_Entregado"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipo))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
                .Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))

            End With

            If Eliminar.Execute() Then
                Return True
            Else
                ' A failed Execute sets _MsgError without logging through Save_Msg. Only the
                ' exception path below logs.
                _MsgError = Eliminar.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Eliminar_Documentos_Entregados")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one delivered-document row per row of _Data.Tables(0) and stops at the first failed
    ''' insert, returning False. Rows inserted before that point stay on the connection.
    ''' </summary>
    Private Function Agregar_Documentos_Entregados() As Boolean

        Try
            Dim Insertar As New TInsert(_Transaccion.Conexion)

            ' The first table is taken by position, not by name, so it must carry all the columns
            ' read below.
            For Each rowDetalle As DataRow In _Data.Tables(0).Rows
                With Insertar

                    .Table = "Factura_Documento_Entregado"
                    .Into("Emp_Id", New TValue(rowDetalle("Emp_Id")))
                    .Into("TipoDoc_Id", New TValue(rowDetalle("TipoDoc_Id")))
                    .Into("Suc_Id", New TValue(rowDetalle("Suc_Id")))
                    .Into("Caja_Id", New TValue(rowDetalle("Caja_Id")))
                    .Into("Factura_Id", New TValue(rowDetalle("Factura_Id")))
                    .Into("Articulo_Id", New TValue(rowDetalle("Articulo_Id")))
                    .Into("Cantidad", New TValue(rowDetalle("Cantidad")))
                    .Into("Usuario_Id", New TValue(rowDetalle("Usuario_Id")))
                    ' The delivery date is the local clock at insert time, not a value taken from
                    ' the row.
                    .Into("Fecha_Entrega", New TValue(Now))

                End With

                If Insertar.Execute() Then
                    ' Clear runs only after a successful insert, which readies the shared builder
                    ' for the next row. On failure the method returns immediately, so no clear is
                    ' needed.
                    Insertar.Clear()
                Else
                    Call Save_Msg(Me, Insertar.MSG_Error, "Agregar_Documentos_Entregados")
                    _MsgError = Insertar.MSG_Error
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Agregar_Documentos_Entregados")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a new, empty table named "Encabezado" whose columns are for an inventory movement
    ''' header. It has no rows and no primary key.
    ''' </summary>
    Private Function GenerarTablaEncabezado() As DataTable
        ' The variable is declared as Object, so the Columns.Add calls below are late-bound. That
        ' is allowed because the file turns Option Strict Off.
        Dim table As Object = New DataTable("Encabezado")

        ' Type.GetType with a full System type name yields the matching CLR type, so each column
        ' gets a real type rather than an Object column.
        table.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("SubDoc_id", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Usuario_Id", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Suc_Destino", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Bodega_Destino", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Mov_Tipo_Ajuste", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Mov_Fecha", Type.GetType("System.DateTime")))
        table.Columns.Add(New DataColumn("Mov_Fecha_Aplicado", Type.GetType("System.DateTime")))
        table.Columns.Add(New DataColumn("Mov_Fecha_Anulado", Type.GetType("System.DateTime")))
        table.Columns.Add(New DataColumn("Mov_Fecha_Despachado", Type.GetType("System.DateTime")))
        table.Columns.Add(New DataColumn("Mov_Fecha_Impreso", Type.GetType("System.DateTime")))
        table.Columns.Add(New DataColumn("Mov_Fecha_Ingreso", Type.GetType("System.DateTime")))
        table.Columns.Add(New DataColumn("Mov_Fecha_Recibido", Type.GetType("System.DateTime")))
        table.Columns.Add(New DataColumn("Mov_Subtotal", Type.GetType("System.Double")))
        table.Columns.Add(New DataColumn("Mov_Total", Type.GetType("System.Double")))
        table.Columns.Add(New DataColumn("Mov_Precio_Total", Type.GetType("System.Double")))
        table.Columns.Add(New DataColumn("Mov_Comentario", Type.GetType("System.String")))
        table.Columns.Add(New DataColumn("Mov_Estado", Type.GetType("System.String")))
        table.Columns.Add(New DataColumn("Mov_Utilizado", Type.GetType("System.Boolean")))
        table.Columns.Add(New DataColumn("Mov_Interbodega", Type.GetType("System.Boolean")))
        table.Columns.Add(New DataColumn("Mov_Aplicar_Consignacion", Type.GetType("System.Boolean")))
        table.Columns.Add(New DataColumn("Mov_Usuario_Aplica", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Mov_Usuario_Anula", Type.GetType("System.Int32")))
        table.Columns.Add(New DataColumn("Mov_Usuario_Recibe", Type.GetType("System.Int32")))


        Return table

    End Function

End Class
