' Lists a client's open receivable documents and reads a per-company counter for TCXCRecibo.
' ListFacturas stacks an invoice query and a notes query into one union, and the two share the
' same joins, CASE expressions and column order. ListFacturas_SAP returns rows under the same
' column names from the SAP document table, so callers can read either result the same way.
' SiguienteReciboID reads a counter row on the _Transaccion_FAS connection, or creates it at 1. On
' failure each method logs through Save_Msg, copies the message to _MsgError and returns Nothing
' or -1 instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Data

Partial Public Class TCXCRecibo
    Inherits TManagerTable

#Region "Methods"

    ''' <summary>
    ''' Builds two DISTINCT queries, with invoices tagged tipo 1 and notes tagged tipo 4, and runs
    ''' them as one union. Both select the same 25 columns in the same order, so any column added to
    ''' one must be added to the other at the same position.
    ''' </summary>
    Public Function ListFacturas(Param As ParamFilter) As DataSet
        Try
            Dim Sql As TQuery
            Dim SqlN As TQuery
            Dim nCase As TCase
            Dim CrNombreCorto As TCase

            ' Yields C.NumDocPadre, or 'NA' when the full join found no detail row linking this
            ' document to a parent of type 3.
            Dim pregunta_nula As New TIsNull(New TField("C", "NumDocPadre"), New TValue("NA"))

            ' The WHEN added next maps 'NA' to 0, so a document with no such parent row gets NC 0.
            ' The 1 passed here is the constructor's other result.
            nCase = New TCase(pregunta_nula, New TValue(1), "NC")
            nCase.AddWhen(New TValue("NA"), New TValue(0))

            ' StrTramite shows D.numero from cxc_tramites, but the WHEN below maps Tramite -1 to
            ' 'NO'.
            CrNombreCorto = New TCase(New TField("A", "Tramite"), New TField("D", "numero"), "StrTramite")

            CrNombreCorto.AddWhen(New TValue(-1), New TValue("NO"))

            ' Joins detail rows that match company, type and number and whose parent type is 3.
            ' The notes query reuses this object and Join3 as they are, so aliases C and D must
            ' mean the same thing in both queries.
            Dim Join = New TJoin(TTipoJoin.FULL, "cxc_DetalleDocumentos", "C", True)
            Join.Where(New TField("C", "id_empresa"), OperadoresFiltros.Igual, New TField("A", "Empresa"))
            Join.Where(New TField("C", "TipoDocDetalle"), OperadoresFiltros.Igual, New TField("A", "Tipo"))
            Join.Where(New TField("C", "NumDocDetalle"), OperadoresFiltros.Igual, New TField("A", "Numero"))
            Join.Where(New TField("C", "TipoDocPadre"), OperadoresFiltros.Igual, New TValue(3))

            Dim Join3 = New TJoin(TTipoJoin.FULL, "cxc_tramites", "D", True)
            Join3.Where(New TField("D", "Empresa"), OperadoresFiltros.Igual, New TField("A", "Empresa"))
            Join3.Where(New TField("D", "tramite"), OperadoresFiltros.Igual, New TField("A", "tramite"))

            ' The late charge still owed is Mora_Calculada minus Mora_Pagada. The same difference
            ' is built twice so it can be emitted under the aliases Mora and Mora_nuevo.
            Dim OperadorMora1 = New TExpOperation(New TField("Mora_Calculada"), OperacionExp.Resta, New TField("Mora_Pagada"), "Mora")
            Dim OperadorMora2 = New TExpOperation(New TField("Mora_Calculada"), OperacionExp.Resta, New TField("Mora_Pagada"), "Mora_nuevo")

            Sql = New TQuery(_Transaccion.Conexion)
            Sql.Distinct = True

            Sql.Selected(New TValue(1, "tipo"))
            Sql.Selected(New TField("A", "Numero"))
            Sql.Selected(New TValue(0, "ID"))
            Sql.Selected(New TField("A", "Tipo", "TipoDoc"))
            Sql.Selected(New TField("A", "Saldo"))
            Sql.Selected(New TField("A", "Fecha"))
            Sql.Selected(New TField("A", "Vencimiento"))
            Sql.Selected(New TField("A", "Moneda"))
            Sql.Selected(New TField("B", "Nombre_Corto", "Moneda_Nombre"))
            Sql.Selected(New TField("A", "Contado"))
            ' Zero placeholders are cast to Float so these columns come out numeric for the rows
            ' that callers fill in later.
            Sql.Selected(New TCast(New TValue(0, "Porc_Pronto_Pago"), TypeField.Float, "Porc_Pronto_Pago"))
            Sql.Selected(New TCast(New TValue(0, "Monto_Pronto_Pago"), TypeField.Float, "Monto_Pronto_Pago"))
            Sql.Selected(New TField("A", "Monto"))
            Sql.Selected(New TField("A", "subtotal"))
            Sql.Selected(New TField("A", "Cobro_capital"))
            ' Saldo_nuevo adds the outstanding mora to the balance. For example, Saldo 100 with
            ' Mora_Calculada 15 and Mora_Pagada 5 gives Mora 10 and Saldo_nuevo 110.
            Sql.Selected(New TExpOperation(New TField("A", "Saldo"), OperacionExp.Suma, OperadorMora1, "Saldo_nuevo"))
            Sql.Selected(New TCast(New TValue(0, "Abono"), TypeField.Float, "Abono"))
            Sql.Selected(New TCast(New TValue(0, "TipoCambio"), TypeField.Float, "TipoCambio"))
            Sql.Selected(New TCast(New TField("A", "Concepto"), TypeField.Varchar, "Concepto"))
            Sql.Selected(nCase)
            Sql.Selected(OperadorMora1)
            Sql.Selected(OperadorMora2)
            Sql.Selected(New TField("A", "Tramite"))
            Sql.Selected(CrNombreCorto)
            Sql.Selected(New TValue(0, "Modificada"))
            Sql.From(New TFrom("Monedas", "B", True))
            Sql.From(New TFrom("cxc_Facturas", "A", True))
            Sql.From(Join)
            Sql.From(Join3)
            ' The currency table is joined in the WHERE clause, and this supplies Moneda_Nombre.
            Sql.Where(New TField("A", "Moneda"), OperadoresFiltros.Igual, New TField("B", "ID"))
            Sql.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Cliente"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            ' Only invoices in Estado 1 or 3 are listed.
            Sql.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto("1, 3"))
            ' Comparing the balance rounded to two decimals drops leftover fractions, so a balance
            ' of 0.004 rounds to 0.00 and the invoice is excluded.
            Sql.Where(New TRound(New TField("A", "Saldo"), 2, "Saldo"), OperadoresFiltros.Diferente, New TValue(0))
            Sql.Where(New TField("A", "STATE"), OperadoresFiltros.Igual, New TValue(0))
            Sql.Where(New TField("A", "pendiente"), OperadoresFiltros.Igual, New TValue(0))
            ' This pair admits a document whose Tramite is -1 or whose cxc_tramites row has
            ' Aplicado 1. TQuery decides how the pair is grouped with the AND conditions above.
            Sql.WhereOR(New TField("A", "Tramite"), OperadoresFiltros.Igual, New TValue(-1))
            Sql.WhereOR(New TField("D", "Aplicado"), OperadoresFiltros.Igual, New TValue(1))


            ' The notes query fills the same output columns from cxc_Notas, with the same
            ' currency, company and client conditions.
            SqlN = New TQuery(_Transaccion.Conexion)
            SqlN.Distinct = True

            SqlN.Selected(New TValue(4, "tipo"))
            SqlN.Selected(New TField("A", "Numero"))
            SqlN.Selected(New TValue(0, "ID"))
            SqlN.Selected(New TField("A", "Tipo", "TipoDoc"))
            SqlN.Selected(New TField("A", "Saldo"))
            SqlN.Selected(New TField("A", "Fecha"))
            SqlN.Selected(New TField("A", "Vencimiento"))
            SqlN.Selected(New TField("A", "Moneda"))
            SqlN.Selected(New TField("B", "Nombre_Corto", "Moneda_Nombre"))

            ' Columns that notes do not carry are filled with constant 0 to keep the union shape.
            ' Cobro_capital is filled from the note's CreacionLocal column.
            SqlN.Selected(New TValue(0, "Contado"))
            SqlN.Selected(New TCast(New TValue(0, "Porc_Pronto_Pago"), TypeField.Float, "Porc_Pronto_Pago"))
            SqlN.Selected(New TCast(New TValue(0, "Monto_Pronto_Pago"), TypeField.Float, "Monto_Pronto_Pago"))
            SqlN.Selected(New TField("A", "Monto"))
            SqlN.Selected(New TValue(0, "subtotal"))
            SqlN.Selected(New TField("A", "CreacionLocal", "Cobro_capital"))
            ' No mora is computed for notes, so Saldo_nuevo is the plain balance and Mora and
            ' Mora_Nuevo are the constant "0".
            SqlN.Selected(New TField("A", "Saldo", "Saldo_nuevo"))
            SqlN.Selected(New TValue(0, "Abono"))
            SqlN.Selected(New TValue(0, "TipoCambio"))
            SqlN.Selected(New TCast(New TField("A", "Concepto"), TypeField.Varchar, "Concepto"))
            SqlN.Selected(nCase)
            SqlN.Selected(New TValue("0", "Mora"))
            SqlN.Selected(New TValue("0", "Mora_Nuevo"))
            SqlN.Selected(New TField("A", "Tramite"))
            SqlN.Selected(CrNombreCorto)
            SqlN.Selected(New TValue(0, "Modificada"))


            SqlN.From(New TFrom("Monedas", "B", True))
            SqlN.From(New TFrom("cxc_Notas", "A", True))
            SqlN.From(Join)
            SqlN.From(Join3)
            SqlN.Where(New TField("A", "Moneda"), OperadoresFiltros.Igual, New TField("B", "ID"))
            SqlN.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SqlN.Where(New TField("A", "Cliente"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            ' Only notes of Tipo 4 are taken.
            SqlN.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(4))
            ' Notes are accepted in Estado 1 or 3, as invoices are.
            SqlN.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto("1, 3"))

            SqlN.Where(New TRound(New TField("A", "Saldo"), 2, "Saldo"), OperadoresFiltros.Diferente, New TValue(0))
            SqlN.Where(New TField("A", "pendiente"), OperadoresFiltros.Igual, New TValue(0))
            SqlN.WhereOR(New TField("A", "Tramite"), OperadoresFiltros.Igual, New TValue(-1))
            SqlN.WhereOR(New TField("D", "Aplicado"), OperadoresFiltros.Igual, New TValue(1))

            ' The ordering sits on the last query of the union, where SQL allows ORDER BY. It uses
            ' output column names, so invoices and notes are sorted together by date and then by
            ' number.
            SqlN.OrdenBy(New TField("Fecha"), TipoOrden.Ascendente)
            SqlN.OrdenBy(New TField("Numero"), TipoOrden.Ascendente)


            ' The invoice query goes first and the notes query second, which places the ORDER BY
            ' at the end of the combined statement.
            Dim Union As New TUnion(_Transaccion.Conexion)
            Union.AddSql(Sql)
            Union.AddSql(SqlN)

            ' On success the DataSet holds the union result as its only table. On failure the
            ' error is logged and stored in _MsgError, and Nothing is returned.
            If (Union.Open()) Then
                Dim ds As New DataSet
                ds.Tables.Add(Union.Data)
                Return ds
            Else
                Save_Msg(Me, Union.MSG_Error, "ListFacturas")
                _MsgError = Union.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            ' An exception thrown while building or running the union gets the same handling as a
            ' failed Open.
            Save_Msg(Me, ex.Message, "ListFacturas")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads receivable documents from SAP_Documento_x_Cliente and renames every column to the
    ''' names ListFacturas uses, so both results share one column layout.
    ''' </summary>
    Public Function ListFacturas_SAP(Param As ParamFilter) As DataSet
        Try
            Dim Sql As TQuery
            Sql = New TQuery(_Transaccion.Conexion)
            Sql.Distinct = True

            Sql.Selected(New TField("A", "Tipo_id", "tipo"))
            Sql.Selected(New TField("A", "DxC_Numero", "Numero"))
            Sql.Selected(New TField("A", "Documento_ID", "ID"))
            Sql.Selected(New TField("A", "Tipo_id", "TipoDoc"))
            Sql.Selected(New TField("A", "DxC_Saldo", "Saldo"))
            Sql.Selected(New TField("A", "DxC_Fecha", "Fecha"))
            Sql.Selected(New TField("A", "DxC_Vencimiento", "Vencimiento"))
            Sql.Selected(New TField("B", "Moneda_id", "Moneda"))
            Sql.Selected(New TField("B", "Moneda_Simbolo", "Moneda_Nombre"))
            Sql.Selected(New TValue(0, "Contado"))
            Sql.Selected(New TCast(New TValue(0, "Porc_Pronto_Pago"), TypeField.Float, "Porc_Pronto_Pago"))
            Sql.Selected(New TCast(New TValue(0, "Monto_Pronto_Pago"), TypeField.Float, "Monto_Pronto_Pago"))
            Sql.Selected(New TField("A", "DxC_Monto", "Monto"))
            Sql.Selected(New TField("A", "DxC_Monto", "subtotal"))
            Sql.Selected(New TValue(0, "Cobro_capital"))
            ' Mora comes precomputed in DxC_Mora, so Saldo_nuevo is balance plus mora. For
            ' example, 200 plus 12 gives 212.
            Sql.Selected(New TExpOperation(New TField("A", "DxC_Saldo"), OperacionExp.Suma, New TField("A", "DxC_Mora"), "Saldo_nuevo"))

            Sql.Selected(New TCast(New TValue(0, "Abono"), TypeField.Float, "Abono"))
            Sql.Selected(New TCast(New TValue(0, "TipoCambio"), TypeField.Float, "TipoCambio"))
            Sql.Selected(New TCast(New TField("A", "DxC_Concepto", "Concepto"), TypeField.Varchar, "Concepto"))

            ' NC, Modificada and Tramite are read straight from the SAP row instead of being
            ' computed by CASE expressions.
            Sql.Selected(New TField("A", "DxC_PoseeNC", "NC"))
            Sql.Selected(New TField("A", "DxC_Mora", "Mora"))
            Sql.Selected(New TField("A", "DxC_Mora", "Mora_nuevo"))
            Sql.Selected(New TField("A", "DxC_Tramite", "Tramite"))
            ' StrTramite is always 'NO' here, the same value ListFacturas shows for documents
            ' without a procedure.
            Sql.Selected(New TValue("NO", "StrTramite"))

            Sql.Selected(New TField("A", "DxC_Modificada", "Modificada"))

            ' These are separate tables from the Monedas and cxc tables used by ListFacturas.
            Sql.From(New TFrom("Moneda", "B", True))
            Sql.From(New TFrom("SAP_Documento_x_Cliente", "A", True))
            Sql.From(New TFrom("Cliente", "C", True))

            ' Currency and client are matched per company through Emp_Id and Codigo_Interfaz, not
            ' through internal ids.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "DxC_Moneda"), OperadoresFiltros.Igual, New TField("B", "Codigo_Interfaz"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql.Where(New TField("A", "Cliente_id"), OperadoresFiltros.Igual, New TField("C", "Codigo_Interfaz"))
            ' Param.Empresa filters Cadena_id, and Param.Cliente is matched against the client
            ' table's own id, which is linked to the document through Codigo_Interfaz.
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("C", "Cliente_id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))


            ' Unlike ListFacturas, no balance, state or ordering condition is applied, so every
            ' matching row for the client is returned.
            If (Sql.Open()) Then
                Dim ds As New DataSet
                ds.Tables.Add(Sql.Data)
                Return ds
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListFacturas_SAP")
                _MsgError = Sql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListFacturas_SAP")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored value of this company's counter named TIPODOCU0002 without changing it.
    ''' If the counter row does not exist it is created at 1, and -1 signals an error.
    ''' </summary>
    Public Function SiguienteReciboID(pEmpresa As Integer) As Integer
        Try
            Dim Sql As TQuery
            ' The counter is read and written on the _Transaccion_FAS connection, not the
            ' _Transaccion connection that the listing methods use.
            Sql = New TQuery(_Transaccion_FAS.Conexion)

            Sql.Selected(New TField("A", "value"))
            Sql.From(New TFrom("cxc_Contadores", "A", True))
            Sql.Where(New TField("A", "Nombre"), OperadoresFiltros.Igual, New TValue("TIPODOCU0002"))
            Sql.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(pEmpresa))

            If (Sql.Open()) Then
                ' On the found path only, _Eof is set False and Clear() is called before the value
                ' is returned.
                If (Sql.RowCount > 0) Then
                    _Eof = False
                    Clear()
                    ' DataRow column lookup ignores case, so "Value" finds the selected "value"
                    ' column. A DBNull value fails the conversion to Integer, and the Catch then
                    ' returns -1.
                    Return Sql.Data.Rows(0)("Value")
                Else

                    ' The first call for a company inserts the counter with Value 1 and returns 1,
                    ' so a later call reads 1 until something else advances it.
                    Dim InsertCnt As New TInsert(_Transaccion_FAS.Conexion)
                    InsertCnt.Table = "cxc_Contadores"
                    InsertCnt.Into("Empresa", New TValue(pEmpresa))
                    InsertCnt.Into("Nombre", New TValue("TIPODOCU0002"))
                    InsertCnt.Into("Value", New TValue(1))
                    InsertCnt.Into("Fecha_Actualizacion", New TValue(Now))
                    If (InsertCnt.Execute()) Then
                        Return 1
                    Else
                        Save_Msg(Me, InsertCnt.MSG_Error, "SiguienteReciboID")
                        _MsgError = InsertCnt.MSG_Error
                        Return -1
                    End If
                End If
            Else
                ' The same -1 result is returned for a failed read and for a failed insert, so
                ' callers cannot tell the two apart.
                Save_Msg(Me, Sql.MSG_Error, "SiguienteReciboID")
                _MsgError = Sql.MSG_Error
                Return -1
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "SiguienteReciboID")
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

#End Region


End Class
