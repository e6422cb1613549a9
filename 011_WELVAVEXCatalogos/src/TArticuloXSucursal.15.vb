' Recalculates branch margins and sale prices for the articles listed in a temporary table, copies
' the results to child articles that inherit their parent's price, and writes a price-change log
' entry. The recalculation runs three UPDATE statements in one transaction held in _Transaccion:
' margins first, then prices built from the stored margins, then child rows filled from a subquery
' over the parent rows. The price step and the child step each read columns written by the step
' before, so the order must be kept. The log routine only builds a record and inserts it through
' the same connection.
Imports WELVAVEX.AccesoDatos

Partial Public Class TArticuloXSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region " PROPIEDADES "

#End Region

#Region " METODOS PRIVADOS "

#End Region

#Region " FUNCIONES "

    ''' <summary>
    ''' Returns True after committing all three updates, or False after rolling back. pTablaTemporal
    ''' names a table, aliased TMP, that supplies Emp_Id, Suc_Id and Articulo_Id keys, new values
    ''' Valor1 to Valor6, and previous MargenN_Ant and PrecioN_Ant values. The two flags only choose
    ''' the cost expression the prices are built on.
    ''' </summary>
    Private Function Utilizar_Formula_MargenSobreCosto_MargenSobreCostoMenosDescuento(ByVal pTablaTemporal As String, _
                                                                                      ByVal pForma_Precio_Ult_Costo As Boolean, _
                                                                                      ByVal pMargensobreCosto As Boolean) As Boolean
        Try

            ' Every statement below runs on this transaction's connection, so a failure in any
            ' later step also undoes the margin update.
            _Transaccion.BeginTransaction()

            ' StrCosto is SQL text spliced into the price formulas, not a value. It is the gross
            ' cost when pForma_Precio_Ult_Costo and pMargensobreCosto are both set, the gross cost
            ' less AxS_Desc_Precios when only pForma_Precio_Ult_Costo is set, and the current cost
            ' otherwise.
            Dim StrCosto As String = String.Empty
            If pForma_Precio_Ult_Costo Then
                If pMargensobreCosto Then
                    StrCosto = "AXS.AxS_Costo_Bruto"
                Else
                    StrCosto = "(AXS.AxS_Costo_Bruto - AXS.AxS_Desc_Precios)"
                End If

            Else
                StrCosto = "AXS.AxS_Costo_Actual"
            End If

            ' Each margin CASE takes TMP.ValorN when it is not zero and otherwise TMP.MargenN_Ant,
            ' so a zero means keep the old margin: Valor1 = 0 with Margen1_Ant = 30 writes 30.
            Dim case_Margen1 As New TCase(New TField("", ""), New TField("TMP", "Margen1_Ant"))
            case_Margen1.AddWhen(New TField("TMP", "Valor1"), OperadoresFiltros.Diferente, New TValue(0), New TField("TMP", "Valor1"))

            Dim case_Margen2 As New TCase(New TField("", ""), New TField("TMP", "Margen2_Ant"))
            case_Margen2.AddWhen(New TField("TMP", "Valor2"), OperadoresFiltros.Diferente, New TValue(0), New TField("TMP", "Valor2"))

            Dim case_Margen3 As New TCase(New TField("", ""), New TField("TMP", "Margen3_Ant"))
            case_Margen3.AddWhen(New TField("TMP", "Valor3"), OperadoresFiltros.Diferente, New TValue(0), New TField("TMP", "Valor3"))

            Dim case_Margen4 As New TCase(New TField("", ""), New TField("TMP", "Margen4_Ant"))
            case_Margen4.AddWhen(New TField("TMP", "Valor4"), OperadoresFiltros.Diferente, New TValue(0), New TField("TMP", "Valor4"))

            Dim case_Margen5 As New TCase(New TField("", ""), New TField("TMP", "Margen5_Ant"))
            case_Margen5.AddWhen(New TField("TMP", "Valor5"), OperadoresFiltros.Diferente, New TValue(0), New TField("TMP", "Valor5"))

            Dim case_Margen6 As New TCase(New TField("", ""), New TField("TMP", "Margen6_Ant"))
            case_Margen6.AddWhen(New TField("TMP", "Valor6"), OperadoresFiltros.Diferente, New TValue(0), New TField("TMP", "Valor6"))


            ' The inner join on company, branch and article limits the update to
            ' Articulo_x_Sucursal rows that have a temp row; the price update reuses this join.
            Dim Joins_Base As New TJoin(TTipoJoin.Inner, pTablaTemporal, "TMP", True)
            Joins_Base.Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("TMP", "Emp_Id"))
            Joins_Base.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("TMP", "Suc_Id"))
            Joins_Base.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))


            Dim Update As New TUpdate(Me._Transaccion.Conexion)
            With Update
                .Table = "Articulo_x_Sucursal"
                .SetValue("AxS_Margen1", case_Margen1)
                .SetValue("AxS_Margen2", case_Margen2)
                .SetValue("AxS_Margen3", case_Margen3)
                .SetValue("AxS_Margen4", case_Margen4)
                .SetValue("AxS_Margen5", case_Margen5)
                .SetValue("AxS_Margen6", case_Margen6)
                .SetValue("AxS_Fec_Actualizacion", New TField("", "GetDate()")) ' Inicio la fecha de la actualizacion del registro
                .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                .From(Joins_Base)

                ' A False from Execute becomes an exception so the catch block rolls back and
                ' records MSG_Error.
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

            ' Price N is recalculated only when the cost is not zero; otherwise TMP.PrecioN_Ant is
            ' written back. The formula reads AxS.AxS_MargenN, which already holds the margin from
            ' the first update. Example: cost 80 and margin 25 give Round(80 + 80 * 25 / 100, 6) =
            ' 100, which dbo.Obtener_Precio receives with the row keys.
            Dim case_Precio1 As New TCase(New TField("", ""), New TField("TMP", "Precio1_Ant"))
            case_Precio1.AddWhen(New TField("", StrCosto), OperadoresFiltros.Diferente, New TValue(0), New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, Round(" & StrCosto & " + (" & StrCosto & " * AxS.AxS_Margen1 / 100), 6))"))

            Dim case_Precio2 As New TCase(New TField("", ""), New TField("TMP", "Precio2_Ant"))
            case_Precio2.AddWhen(New TField("", StrCosto), OperadoresFiltros.Diferente, New TValue(0), New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, Round(" & StrCosto & " + (" & StrCosto & " * AxS.AxS_Margen2 / 100), 6))"))

            Dim case_Precio3 As New TCase(New TField("", ""), New TField("TMP", "Precio3_Ant"))
            case_Precio3.AddWhen(New TField("", StrCosto), OperadoresFiltros.Diferente, New TValue(0), New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, Round(" & StrCosto & " + (" & StrCosto & " * AxS.AxS_Margen3 / 100), 6))"))

            Dim case_Precio4 As New TCase(New TField("", ""), New TField("TMP", "Precio4_Ant"))
            case_Precio4.AddWhen(New TField("", StrCosto), OperadoresFiltros.Diferente, New TValue(0), New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, Round(" & StrCosto & " + (" & StrCosto & " * AxS.AxS_Margen4 / 100), 6))"))

            Dim case_Precio5 As New TCase(New TField("", ""), New TField("TMP", "Precio5_Ant"))
            case_Precio5.AddWhen(New TField("", StrCosto), OperadoresFiltros.Diferente, New TValue(0), New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, Round(" & StrCosto & " + (" & StrCosto & " * AxS.AxS_Margen5 / 100), 6))"))

            Dim case_Precio6 As New TCase(New TField("", ""), New TField("TMP", "Precio6_Ant"))
            case_Precio6.AddWhen(New TField("", StrCosto), OperadoresFiltros.Diferente, New TValue(0), New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, Round(" & StrCosto & " + (" & StrCosto & " * AxS.AxS_Margen6 / 100), 6))"))


            Dim udtPrecio As New TUpdate(Me._Transaccion.Conexion)
            With udtPrecio
                .Table = "Articulo_x_Sucursal"
                .SetValue("AxS_Precio1", case_Precio1)
                .SetValue("AxS_Precio2", case_Precio2)
                .SetValue("AxS_Precio3", case_Precio3)
                .SetValue("AxS_Precio4", case_Precio4)
                .SetValue("AxS_Precio5", case_Precio5)
                .SetValue("AxS_Precio6", case_Precio6)
                ' Every updated row gets the class's _Formula value in AxS_Precio_Fijo, whichever
                ' cost expression was used.
                .SetValue("AxS_Precio_Fijo", New TValue(Me._Formula))
                .SetValue("AxS_Fec_Actualizacion", New TField("", "GetDate()")) ' Inicio la fecha de la actualizacion del registro
                .From(New TFrom("Articulo_x_Sucursal", "AXS", True))

                .From(Joins_Base)

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If

            End With


            'Actualizacion de Precios Padre a Precios Hijos


            Dim case_Factor_Unitario As New TCase(New TField("A", "Articulo_Factor_Unitario"), New TField("A", "Articulo_Factor_Unitario"), "Factor_Unitario")
            ' A zero factor is treated as 1, so the child price below equals the parent price
            ' instead of becoming zero.
            With case_Factor_Unitario
                .AddWhen(New TValue(0), New TValue(1))
            End With

            ' Articulo is matched to the temp table on company and article only; the branch comes
            ' from the temp row through the Articulo_x_Sucursal join below.
            Dim Joins_Articulo As New TJoin(TTipoJoin.Inner, pTablaTemporal, "TMP", True)
            With Joins_Articulo
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("TMP", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))
            End With

            ' AH is the child article named by the parent's Articulo_Codigo_Hijo, so a parent
            ' without a matching child contributes no rows.
            Dim Joins_ArticulosHijos As New TJoin(TTipoJoin.Inner, "Articulo", "AH", True)
            With Joins_ArticulosHijos
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AH", "Emp_Id"))
                .Where(New TField("A", "Articulo_Codigo_Hijo"), OperadoresFiltros.Igual, New TField("AH", "Articulo_Id"))
            End With

            ' This reads the parent's branch row, which by now holds the margins and prices
            ' written earlier in the same transaction.
            Dim Joins_ArticulosXSucursal As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)
            With Joins_ArticulosXSucursal
                .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
                .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxS", "Suc_Id"))
                .Where(New TField("TMP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
            End With


            'CASE WHEN A.Articulo_Factor_Unitario = 0 THEN 1 ELSE A.Articulo_Factor_Unitario END AS 'Factor_Unitario'

            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("TMP", "Emp_Id"))
                .Selected(New TField("TMP", "Suc_Id"))
                .Selected(New TField("AxS", "AxS_Precio_Fijo"))
                .Selected(New TField("AH", "Articulo_Id", "Articulo_Hijo"))
                .Selected(New TField("AxS", "AxS_Margen1"))
                .Selected(New TField("AxS", "AxS_Margen2"))
                .Selected(New TField("AxS", "AxS_Margen3"))
                .Selected(New TField("AxS", "AxS_Margen4"))
                .Selected(New TField("AxS", "AxS_Margen5"))
                .Selected(New TField("AxS", "AxS_Margen6"))
                ' Each child price is the parent's new price times the factor: parent price 10
                ' with factor 12 gives 120, and with factor 0 gives 10.
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio1"), OperacionExp.Mult, case_Factor_Unitario, "Precio1"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio2"), OperacionExp.Mult, case_Factor_Unitario, "Precio2"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio3"), OperacionExp.Mult, case_Factor_Unitario, "Precio3"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio4"), OperacionExp.Mult, case_Factor_Unitario, "Precio4"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio5"), OperacionExp.Mult, case_Factor_Unitario, "Precio5"))
                .Selected(New TExpOperation(New TField("AxS", "AxS_Precio6"), OperacionExp.Mult, case_Factor_Unitario, "Precio6"))
                .From(New TFrom("Articulo", "A", True))
                .From(Joins_Articulo)
                .From(Joins_ArticulosHijos)
                .From(Joins_ArticulosXSucursal)
                ' Only children flagged Articulo_Hijo_Hereda_Precio = 1 are carried over; other
                ' children keep their own margins and prices.
                .Where(New TField("AH", "Articulo_Hijo_Hereda_Precio"), OperadoresFiltros.Igual, New TValue(1))
            End With

            ' The query becomes the derived table TMPAux, matched to the child's
            ' Articulo_x_Sucursal row in the parent's company and branch; a child with no row in
            ' that branch is not updated.
            Dim join2 As New TJoin(TTipoJoin.Inner, Qry, "TMPAux")
            join2.Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("TMPAux", "Emp_Id"))
            join2.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("TMPAux", "Suc_Id"))
            join2.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMPAux", "Articulo_Hijo"))

            ' Margins and the fixed-price flag are copied from the parent unchanged; only the
            ' prices are scaled by the factor.
            Dim Update_Hijos As New TUpdate(Me._Transaccion.Conexion)
            With Update_Hijos
                .Table = "Articulo_x_Sucursal"
                .SetValue("AxS_Margen1", New TField("TMPAux", "AxS_Margen1"))
                .SetValue("AxS_Margen2", New TField("TMPAux", "AxS_Margen2"))
                .SetValue("AxS_Margen3", New TField("TMPAux", "AxS_Margen3"))
                .SetValue("AxS_Margen4", New TField("TMPAux", "AxS_Margen4"))
                .SetValue("AxS_Margen5", New TField("TMPAux", "AxS_Margen5"))
                .SetValue("AxS_Margen6", New TField("TMPAux", "AxS_Margen6"))
                .SetValue("AxS_Precio1", New TField("TMPAux", "Precio1"))
                .SetValue("AxS_Precio2", New TField("TMPAux", "Precio2"))
                .SetValue("AxS_Precio3", New TField("TMPAux", "Precio3"))
                .SetValue("AxS_Precio4", New TField("TMPAux", "Precio4"))
                .SetValue("AxS_Precio5", New TField("TMPAux", "Precio5"))
                .SetValue("AxS_Precio6", New TField("TMPAux", "Precio6"))
                .SetValue("AxS_Precio_Fijo", New TField("TMPAux", "AxS_Precio_Fijo"))
                .SetValue("AxS_Fec_Actualizacion", New TField("", "GetDate()")) ' Inicio la fecha de la actualizacion del registro
                .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                .From(join2)

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

            ' Committing only after all three updates keeps margins, prices and child prices
            ' consistent with each other.
            Me._Transaccion.Commit()

            Return True

        Catch ex As Exception
            ' On any failure the whole transaction is undone, the message goes to Save_Msg and
            ' _MsgError, and False is returned instead of rethrowing.
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Uses the connection of _Transaccion but neither begins nor commits a transaction here.
    ''' pTablaTemporal is handed unchanged to Insert_Cambio_Precios. Exceptions are not caught, and
    ''' a failed insert returns False without setting _MsgError.
    ''' </summary>
    Private Function Insertar_Bitacora_Cambio_Precios(ByVal pXml As String, _
                                                      ByVal pUsuario_Id As Integer, _
                                                      ByVal pTablaTemporal As String) As Boolean

        Dim Col As New WELVAVEX.AccesoTablas.TRegBitacoraPrecios
        With Col
            .Emp_Id = _Empresa
            .Bitacora_Id = 0
            .Fecha = Now
            ' Mid is 1-based, so at most the first 8000 characters of the XML are stored; shorter
            ' text is kept whole.
            .XML = Mid(pXml, 1, 8000)
            .Usuario_Id = pUsuario_Id
            .Estado = "AP" ' Aprobado (AP)
            ' At insert time the reversal fields get the fixed date 1900-01-01 and user 0.
            .Fecha_Reversion = CDate("1900-01-01")
            .Usuario_Reversion = 0
        End With

        Dim Man As New TBitacoraPrecios(Me._Transaccion.Conexion)
        With Man
            .Col = Col

            ' The record reaches the insert through Col; a False result is passed straight back to
            ' the caller.
            If Not .Insert_Cambio_Precios(pTablaTemporal) Then
                Return False
            End If

        End With

        Return True

    End Function

#End Region

End Class
