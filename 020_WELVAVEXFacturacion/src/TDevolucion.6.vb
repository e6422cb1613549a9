' Records refunds made against invoice or ticket headers: it checks that a refund's source
' document exists, copies a loaded database row into the column set, and works out the next refund
' number. Exists uses the company, document type, branch, till and document id in the column set,
' so those must be filled in before it is called. It looks in ticket headers first and only then
' in invoice headers. Record_Load and GetNext_Identity override TManagerTable members, and
' numbering is kept separately per company, branch and till.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

''' <summary>Tabla que contiene las devoluciones de productos que se hizo sobre Facturas_Encabezado. Esta tabla no debe tener
''' constrains, su objetivo es llevar un registro en la BD para el momento de consultar las devoluciones hechas a una factura
''' y no tener control directo sobre Notas de credito.</summary>
''' <remarks></remarks>
Partial Public Class TDevolucion
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True as soon as either header table has a matching row. Both lookups reuse one query
    ''' object, which is cleared between them.
    ''' </summary>
    Public Function Exists() As Boolean
        Try
            Dim Q1 As New AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Q1.Selected(New AccesoDatos.TField("A", "Cliente_Id"))
            Q1.Selected(New AccesoDatos.TField("A", "Factura_Fecha"))
            Q1.Selected(New AccesoDatos.TField("A", "Factura_Total"))
            Q1.From(New AccesoDatos.TFrom("Ticket_Encabezado", "A", False))
            Q1.Where(New AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Q1.Where(New AccesoDatos.TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
            Q1.Where(New AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Q1.Where(New AccesoDatos.TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
            Q1.Where(New AccesoDatos.TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    ' A match needs the same client, the same date, and absolute totals that
                    ' differ by less than 0.01, so the sign is ignored. For example, a header
                    ' total of -150.00 against a refund total of 149.995 differs by 0.005 and
                    ' matches.
                    If Q1.Data.Rows(0).Item("Cliente_Id") = Me._Cols.Cliente_Id And Q1.Data.Rows(0).Item("Factura_Fecha") = Me._Cols.Fecha And Math.Abs(Math.Abs(Q1.Data.Rows(0).Item("Factura_Total")) - Math.Abs(Me._Cols.Total)) < 0.01 Then
                        Return True
                    End If
                End If
            Else
                ' A failed query jumps to the Catch block, so the invoice table is never
                ' consulted.
                Throw New Exception(Q1.MSG_Error)
            End If

            ' Clearing drops the ticket query's columns, table and filters, so the invoice query
            ' does not add onto them.
            Q1.Clear()
            Q1.Selected(New AccesoDatos.TField("A", "Cliente_Id"))
            Q1.Selected(New AccesoDatos.TField("A", "Factura_Fecha"))
            Q1.Selected(New AccesoDatos.TField("A", "Factura_Total"))
            Q1.From(New AccesoDatos.TFrom("Factura_Encabezado", "A", False))
            Q1.Where(New AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Q1.Where(New AccesoDatos.TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
            Q1.Where(New AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Q1.Where(New AccesoDatos.TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
            Q1.Where(New AccesoDatos.TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    If Q1.Data.Rows(0).Item("Cliente_Id") = Me._Cols.Cliente_Id And Q1.Data.Rows(0).Item("Factura_Fecha") = Me._Cols.Fecha And Math.Abs(Math.Abs(Q1.Data.Rows(0).Item("Factura_Total")) - Math.Abs(Me._Cols.Total)) < 0.01 Then
                        Return True
                    End If
                End If
            Else
                Throw New Exception(Q1.MSG_Error)
            End If

            ' Reached only when neither table has a row that passes the client, date and total
            ' checks.
            Return False
        Catch ex As Exception
            ' Errors are logged and kept in _MsgError, and the function returns False. Callers
            ' must check _MsgError to tell a failure from a document that was not found.
            Metodos.Save_Msg(Me, ex.Message, "Exists")
            Me._MsgError = ex.Message
            Exists = False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        ' Only the first row of the first table is read, so at least one row must already be
        ' loaded.
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.TipoDoc_id = .Item("TipoDoc_id")
            Me._Cols.Suc_Id = .Item("Suc_Id")
            Me._Cols.Caja_Id = .Item("Caja_Id")


            Me._Cols.Devolucion_Id = .Item("Devolucion_Id")

            ' Columns that may be null become empty strings. Devolucion_Id, Factura_Id, Cliente_Id
            ' and Factura_Clase are assigned directly, without a null check.
            Me._Cols.Suc_Factura = IIf(Not IsDBNull(.Item("Suc_Factura")), .Item("Suc_Factura"), "")
            Me._Cols.Caja_Factura = IIf(Not IsDBNull(.Item("Caja_Factura")), .Item("Caja_Factura"), "")

            Me._Cols.Factura_Id = .Item("Factura_Id")
            Me._Cols.Cliente_Id = .Item("Cliente_Id")
            ' Fecha takes the refund date here, while Exists compares Fecha with the header's
            ' Factura_Fecha.
            Me._Cols.Fecha = IIf(Not IsDBNull(.Item("Devolucion_Fecha")), .Item("Devolucion_Fecha"), "")
            Me._Cols.Total = IIf(Not IsDBNull(.Item("Devolucion_Total")), .Item("Devolucion_Total"), "")
            Me._Cols.Saldo = IIf(Not IsDBNull(.Item("Devolucion_Saldo")), .Item("Devolucion_Saldo"), "")
            Me._Cols.Gastado = IIf(Not IsDBNull(.Item("Devolucion_Gastado")), .Item("Devolucion_Gastado"), "")

            Me._Cols.TipoDoc_Factura = IIf(Not IsDBNull(.Item("TipoDoc_Factura")), .Item("TipoDoc_Factura"), "")
            Me._Cols.FacturaClase = .Item("Factura_Clase")

        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim Q1 As New TQuery(Me._Transaccion.Conexion)
        Q1.Selected(New TMax(New TField("A", "Devolucion_id"), "Maximo"))
        Q1.From(New TFrom("Factura_Devolucion", "A", True))
        Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
        ' The document type is fixed to TTipoDoc.Devolucion instead of _Cols.TipoDoc_id, so only
        ' refund-type rows of this company, branch and till are counted.
        Q1.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion))
        Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
        Q1.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))

        If Q1.Open Then
            ' MAX returns DBNull when no rows match, so the first refund for a till gets 1. If the
            ' highest existing id is 41, the next one is 42.
            If IsDBNull(Q1.Data.Rows(0).Item("Maximo")) Then Return 1 'Inicia con el primer registro
            Return CType(Q1.Data.Rows(0).Item("Maximo") + 1, Long)
        Else
            ' A failed query also yields 1 and raises no error.
            Return 1
        End If
    End Function
End Class
