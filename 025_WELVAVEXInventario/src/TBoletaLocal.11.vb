' Loads the data for printing a local receiving slip (boleta) into the shared _Data DataSet, using
' the transaction's connection. Imprimir_Historico reads one slip from the history tables, and
' Retorna_Desc_Faltantes and Retorna_Imp_Faltantes rebuild per-article discount and tax tables
' from a given query result. The last two expect _Data to already hold a Detalle table, and the
' discount one also an Encabezado table with at least one row. Each function adds its result to
' _Data as a new table and reports failure through its Boolean result and _MsgError.
Imports System.Data.SqlClient
Imports Welvavex.Parametros
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES

Partial Public Class TBoletaLocal
    Inherits TManagerTable

    '#####################################################################################################
    '#####################################################################################################
    Private Function Imprimir_Historico() As Boolean
        Try

            ' Selects header history columns (A), detail history columns (B) and lookup names from
            ' users (C), branches (D), warehouses (E) and providers (F); the joins are written as
            ' equality conditions in Where rather than as join clauses.
            Dim lQuery As New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Emp_Id"))
            lQuery.Selected(New TField("A", "Suc_Id"))
            lQuery.Selected(New TField("D", "Suc_Nombre"))
            lQuery.Selected(New TField("A", "Bodega_Id"))
            lQuery.Selected(New TField("E", "Bodega_Nombre"))

            lQuery.Selected(New TField("A", "Boleta_Id"))
            lQuery.Selected(New TField("A", "Orden_Id"))
            lQuery.Selected(New TField("A", "Prov_Id"))
            lQuery.Selected(New TField("F", "Prov_Nombre"))
            lQuery.Selected(New TField("A", "Usuario_Id"))
            lQuery.Selected(New TField("C", "Usuario_Nombre"))
            lQuery.Selected(New TField("A", "Boleta_Fecha"))
            lQuery.Selected(New TField("A", "Boleta_Subtotal"))
            lQuery.Selected(New TField("A", "Boleta_Descuento"))
            lQuery.Selected(New TField("A", "Boleta_Impuesto"))
            lQuery.Selected(New TField("A", "Boleta_Total"))
            lQuery.Selected(New TField("A", "Boleta_Estado"))
            lQuery.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            lQuery.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            ' The applying and calculating user names are TValue constants, not joins to
            ' Seg_Usuario; only the creating user's name (C) comes from a table.
            lQuery.Selected(New TValue("", "Boleta_Usuario_Aplica_Nombre"))
            lQuery.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            lQuery.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            lQuery.Selected(New TValue("", "Boleta_Usuario_Calculo_Nombre"))

            lQuery.Selected(New TField("B", "Detalle_Num_Factura"))
            lQuery.Selected(New TField("B", "Articulo_Id"))
            lQuery.Selected(New TField("B", "Detalle_Art_Nombre"))
            lQuery.Selected(New TField("B", "Detalle_Tipo_Linea"))
            lQuery.Selected(New TField("B", "Detalle_Cantidad_Facturada"))
            lQuery.Selected(New TField("B", "Detalle_Cantidad_Scaneo"))
            lQuery.Selected(New TField("B", "Detalle_Cantidad_Entrada"))
            lQuery.Selected(New TField("B", "Detalle_Costo_Bruto"))
            lQuery.Selected(New TField("B", "Detalle_Descuento"))
            lQuery.Selected(New TField("B", "Detalle_Costo_Neto"))
            lQuery.Selected(New TField("B", "Detalle_Impuesto"))
            lQuery.Selected(New TField("B", "Detalle_Total"))

            lQuery.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
            lQuery.From(New TFrom("Boleta_Local_Detalle_Hist", "B", True))
            lQuery.From(New TFrom("Seg_Usuario", "C", True))
            lQuery.From(New TFrom("Sucursal", "D", True))
            lQuery.From(New TFrom("Bodega", "E", True))
            lQuery.From(New TFrom("Proveedor", "F", True))

            ' These four conditions pick the single slip identified by the keys already in _Cols.
            lQuery.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            lQuery.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            lQuery.Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
            lQuery.Where(New TField("A", "Boleta_Id"), , New TValue(_Cols.Boleta_Id))

            lQuery.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            lQuery.Where(New TField("B", "Suc_Id"), , New TField("A", "Suc_Id"))
            lQuery.Where(New TField("B", "Bodega_Id"), , New TField("A", "Bodega_Id"))
            lQuery.Where(New TField("B", "Boleta_Id"), , New TField("A", "Boleta_Id"))

            lQuery.Where(New TField("C", "Usuario_Id"), , New TField("A", "Usuario_Id"))

            lQuery.Where(New TField("D", "Emp_Id"), , New TField("A", "Emp_Id"))
            lQuery.Where(New TField("D", "Suc_Id"), , New TField("A", "Suc_Id"))

            ' The warehouse is matched through the branch's company and branch keys plus the
            ' header's Bodega_Id.
            lQuery.Where(New TField("E", "Emp_Id"), , New TField("D", "Emp_Id"))
            lQuery.Where(New TField("E", "Suc_Id"), , New TField("D", "Suc_Id"))
            lQuery.Where(New TField("E", "Bodega_Id"), , New TField("A", "Bodega_Id"))

            lQuery.Where(New TField("F", "Emp_Id"), , New TField("A", "Emp_Id"))
            lQuery.Where(New TField("F", "Prov_Id"), , New TField("A", "Prov_Id"))

            ' If _Data already holds a table with the result's name, Add throws and the Catch
            ' below turns that into a False result.
            If lQuery.Open Then
                _Data.Tables.Add(lQuery.Data)

                Return True
            End If


            ' Query failure path: the query's own error text is logged under this method's name
            ' and kept in _MsgError.
            Metodos.Save_Msg(Me, lQuery.MSG_Error, "Imprimir_Historico")
            _MsgError = lQuery.MSG_Error

            Return False
        Catch ex As Exception
            ' Exceptions are logged with ex.Source as context instead of the method name.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the Descuentos table by merging the discount definitions loaded for each article in
    ''' Detalle into that article's rows of pQueryData; pEsHist zeroes every loaded definition's
    ''' percentage before merging.
    ''' </summary>
    Private Function Retorna_Desc_Faltantes(pQueryData As DataTable, pEsHist As Boolean) As Boolean
        Dim R As DataTable = Nothing

        'Se recorre para buscar los descuentos y los impuestos de cada artículo
        Dim lViewData As New DataView(pQueryData.Copy)
        ' A one-element array, reused on every pass, that becomes the primary key of each
        ' per-article table.
        Dim lArrColumnsData(0) As DataColumn

        Dim ldvDetalle As New DataView(_Data.Tables("Detalle"))
        ' Distinct article ids, so Detalle rows A1, A1, A2 give two passes of the loop.
        Dim lDtArtsDistintos As DataTable = ldvDetalle.ToTable(True, "Articulo_Id")
        ' The provider and agency used for every article come from the first Encabezado row, so
        ' that table must not be empty.
        Dim lRowEncabezado As DataRow = _Data.Tables("Encabezado").Rows(0)

        For Each lrowArtID As DataRow In lDtArtsDistintos.Rows
            Dim lTable As DataTable
            Dim lDefDesc As New TProvDefDescuento(_Transaccion.Conexion)
            ' If loading fails for any article, the function returns False at once, the partly
            ' built table is discarded and nothing is added to _Data.
            If lDefDesc.Lista_AXP_X_Fechas(_Cols.Emp_Id, lRowEncabezado("Prov_Id"), lRowEncabezado("Agencia_Id"), lrowArtID("Articulo_ID"), 0) Then
                lViewData.RowFilter = "Articulo_Id = '" & lrowArtID("Articulo_ID") & "'"

                lTable = lViewData.ToTable

                ' Keying on Id makes Merge match definition rows to query rows with the same Id
                ' instead of appending duplicates; Id must be unique within an article's rows or
                ' setting the key throws.
                lArrColumnsData(0) = lTable.Columns("Id")
                lTable.PrimaryKey = lArrColumnsData

                'En caso de ser proceso de Historico, el campo de boleta_id tiene nombre Orden_id, entonces se hace un alias
                lDefDesc.Data.Tables(0).Columns("Orden_id").ColumnName = "Boleta_Id"
                If pEsHist Then
                    For Each lDesc As DataRow In lDefDesc.Data.Tables(0).Rows
                        lDesc("Detalle_Porcentaje") = 0
                    Next
                End If
                ' Merge also adds any columns present only in the definition table, since the
                ' default schema action is Add.
                lTable.Merge(lDefDesc.Data.Tables(0), True)

                ' The key is removed so the merge into R below appends rows rather than matching
                ' them.
                lTable.PrimaryKey = Nothing

                If IsNothing(R) Then
                    R = lTable.Copy
                    R.TableName = "Descuentos"
                Else
                    R.Merge(lTable.Copy)
                End If

                ' Scans all of R on every pass, including rows from earlier articles: 10% with
                ' amount 0 becomes 0%, while 10% with amount 5 stays.
                For Each lrowDesc As DataRow In R.Rows
                    'Se revisa si a un articulo tiene un descuento
                    'Se pone el porcentaje en cero ya que este descuento no se agrego a la boleta
                    If lrowDesc("Detalle_Porcentaje") > 0 And lrowDesc("Detalle_Monto") = 0 Then
                        lrowDesc("Detalle_Porcentaje") = 0
                    End If
                Next

            Else
                _MsgError = "Error cuando se cargaban los descuentos del artículo"
                Return False
            End If
        Next


        ' Reached only when Detalle has no rows; the empty clone keeps pQueryData's columns so
        ' later readers still find them.
        If IsNothing(R) Then
            R = pQueryData.Clone
            R.TableName = "Descuentos"
        End If

        lViewData = New DataView(R)
        ' ToTable keeps the name Descuentos and returns the rows ordered by Id.
        lViewData.Sort = "Id"

        _Data.Tables.Add(lViewData.ToTable)

        Return True
    End Function

    ''' <summary>
    ''' Builds the Impuestos table from the rows of pQueryData whose Articulo_Id appears in Detalle;
    ''' rows for other articles are dropped, and this function never returns False.
    ''' </summary>
    Private Function Retorna_Imp_Faltantes(pQueryData As DataTable) As Boolean
        Dim R As DataTable = Nothing

        'Se recorre para buscar los descuentos y los impuestos de cada artículo
        Dim lViewData As New DataView(pQueryData.Copy)
        Dim lArrColumnsData(0) As DataColumn

        Dim ldvDetalle As New DataView(_Data.Tables("Detalle"))
        Dim lDtArtsDistintos As DataTable = ldvDetalle.ToTable(True, "Articulo_Id")

        For Each lrowArtID As DataRow In lDtArtsDistintos.Rows
            Dim lTable As DataTable
            ' This is an empty clone of the caller's table, so Clear leaves the caller's rows;
            ' lViewData was built on an earlier copy, so the filter still sees the rows.
            Dim lTableClear As DataTable = pQueryData.Clone
            lTableClear.Clear()
            lViewData.RowFilter = "Articulo_Id = '" & lrowArtID("Articulo_ID") & "'"

            lTable = lViewData.ToTable

            ' Impuesto_Id must be unique within one article's rows, or setting the primary key
            ' throws.
            lArrColumnsData(0) = lTable.Columns("Impuesto_Id")
            lTable.PrimaryKey = lArrColumnsData

            lTable.Merge(lTableClear, True)

            ' The key is removed so the merge into R below appends each article's rows.
            lTable.PrimaryKey = Nothing

            If IsNothing(R) Then
                R = lTable.Copy
                R.TableName = "Impuestos"
            Else
                R.Merge(lTable.Copy)
            End If
        Next


        ' Reached only when Detalle has no rows; the result is then an empty table with
        ' pQueryData's columns.
        If IsNothing(R) Then
            R = pQueryData.Clone
            R.TableName = "Impuestos"
        End If

        lViewData = New DataView(R)
        ' The final table is ordered by Impuesto_Id across all articles and keeps the name
        ' Impuestos.
        lViewData.Sort = "Impuesto_Id"

        _Data.Tables.Add(lViewData.ToTable)

        Return True
    End Function
End Class
