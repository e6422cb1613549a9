' Builds the query for a report that lists, for one suggestion of the chosen company, each
' branch's documents with their item codes, names and quantities, and loads the result into the
' report data set. Generar_Query first runs a small lookup on Sugerido_Encabezado to read
' Sugerido_Tipo. That value picks which pair of header and detail tables is joined: Pedido tables,
' Orden_Local tables or Orden_Exterior tables. All three branches produce the same output columns,
' so the one "ArticuloSugerido" table filled by LlenarDataSet has a single shape whatever the
' type.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros

Public Class TRepCom_DistribucionCompraCentralizada
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' Default type. If the lookup below fails to open or finds no header, this stays 1 and the
        ' Pedido tables are used.
        Dim Tipo As Integer = 1

        'Determinar de que tabla se van a tomar los datos respecto del tipo de solicitud
        Dim TmpQuery As New TQuery(Me._Transaccion.Conexion)
        ' The lookup runs on the same connection as the report transaction and filters only by
        ' company and suggestion number, so it reads the type even when the suggestion's state is
        ' not "AP".
        With TmpQuery
            .Selected(New TField("Sugerido_Tipo"))
            .From(New TFrom("Sugerido_Encabezado", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            .Where(New TField("Sugerido_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Numero_Sugerido))
            ' Tipo is read only when the query opens and returns at least one row. In every other
            ' case the default of 1 is kept, with no error.
            If .Open Then
                If .RowCount > 0 Then
                    ' Only the first row is used; company plus suggestion number are expected to
                    ' identify a single header.
                    Tipo = CInt(TmpQuery.Data.Rows(0).Item("Sugerido_Tipo"))
                End If
            End If
        End With

        With Me._Query
            ' Each branch joins the same S, P, B and A aliases and changes only the tables behind
            ' O and D. The select, from and where lists must stay parallel, or the report table's
            ' columns will differ by type.
            Select Case Tipo
                Case 1

                    .Selected(New TField("S", "Sugerido_Id"))
                    .Selected(New TField("O", "Pedido_Id"))
                    ' Joins the branch id, turned to text, and the branch name with " - " under
                    ' the alias "Sucursal". For example, branch 5 named "Centro" gives "5 -
                    ' Centro".
                    .Selected(New TConcat(New TConvertToString(New TField("O", "Suc_Id")), New TField("B", "Suc_Nombre"), "Sucursal", " - "))
                    ' Exposes the item's main code under the column name Articulo_Id, so report
                    ' consumers read the code and not the internal id.
                    .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
                    .Selected(New TField("A", "Articulo_Nombre"))
                    .Selected(New TField("D", "Detalle_Cantidad"))

                    .From(New TFrom("Sugerido_Encabezado", "S", True))
                    .From(New TFrom("Sugerido_Pedido_Orden_Detalle", "P", True))
                    .From(New TFrom("Pedido_Encabezado", "O", True))
                    .From(New TFrom("Pedido_Detalle", "D", True))
                    .From(New TFrom("Sucursal", "B", True))
                    .From(New TFrom("Articulo_Info", "A", True))

                    .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
                    .Where(New TField("S", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Numero_Sugerido))
                    ' Rows are returned only when the suggestion header's state equals "AP". For
                    ' any other state the result is empty even though the type lookup succeeded.
                    .Where(New TField("S", "Sugerido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

                    ' P links the suggestion to its generated documents per branch. Its
                    ' Documento_Id is matched to the order-document id in each branch.
                    .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    .Where(New TField("P", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("S", "Sugerido_Id"))
                    .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
                    .Where(New TField("O", "Suc_Id"), OperadoresFiltros.Igual, New TField("P", "Suc_Id"))
                    .Where(New TField("O", "Pedido_Id"), OperadoresFiltros.Igual, New TField("P", "Documento_Id"))

                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("O", "Suc_Id"))
                    .Where(New TField("D", "Pedido_Id"), OperadoresFiltros.Igual, New TField("O", "Pedido_Id"))

                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
                    .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("O", "Suc_Id"))

                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

                ' Type 2 reads the Orden_Local tables, where the document key is Orden_Id and not
                ' Pedido_Id.
                Case 2

                    .Selected(New TField("S", "Sugerido_Id"))
                    ' Orden_Id is aliased to Pedido_Id so the output column name matches the
                    ' type-1 branch.
                    .Selected(New TField("O", "Orden_Id", "Pedido_Id"))
                    .Selected(New TConcat(New TConvertToString(New TField("O", "Suc_Id")), New TField("B", "Suc_Nombre"), "Sucursal", " - "))
                    .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
                    .Selected(New TField("A", "Articulo_Nombre"))
                    .Selected(New TField("D", "Detalle_Cantidad"))

                    .From(New TFrom("Sugerido_Encabezado", "S", True))
                    .From(New TFrom("Sugerido_Pedido_Orden_Detalle", "P", True))
                    .From(New TFrom("Orden_Local_Encabezado", "O", True))
                    .From(New TFrom("Orden_Local_Detalle", "D", True))
                    .From(New TFrom("Sucursal", "B", True))
                    .From(New TFrom("Articulo_Info", "A", True))

                    .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
                    .Where(New TField("S", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Numero_Sugerido))
                    .Where(New TField("S", "Sugerido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

                    .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    .Where(New TField("P", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("S", "Sugerido_Id"))
                    .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
                    .Where(New TField("O", "Suc_Id"), OperadoresFiltros.Igual, New TField("P", "Suc_Id"))
                    .Where(New TField("O", "Orden_Id"), OperadoresFiltros.Igual, New TField("P", "Documento_Id"))

                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("O", "Suc_Id"))
                    .Where(New TField("D", "Orden_Id"), OperadoresFiltros.Igual, New TField("O", "Orden_Id"))

                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
                    .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("O", "Suc_Id"))

                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

                ' Any type other than 1 or 2, for example 0 or 3, falls here and reads the
                ' Orden_Exterior tables.
                Case Else

                    .Selected(New TField("S", "Sugerido_Id"))
                    .Selected(New TField("O", "Orden_Id", "Pedido_Id"))
                    .Selected(New TConcat(New TConvertToString(New TField("O", "Suc_Id")), New TField("B", "Suc_Nombre"), "Sucursal", " - "))
                    .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
                    .Selected(New TField("A", "Articulo_Nombre"))
                    .Selected(New TField("D", "Detalle_Cantidad"))

                    .From(New TFrom("Sugerido_Encabezado", "S", True))
                    .From(New TFrom("Sugerido_Pedido_Orden_Detalle", "P", True))
                    .From(New TFrom("Orden_Exterior_Encabezado", "O", True))
                    .From(New TFrom("Orden_Exterior_Detalle", "D", True))
                    .From(New TFrom("Sucursal", "B", True))
                    .From(New TFrom("Articulo_Info", "A", True))

                    .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
                    .Where(New TField("S", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Numero_Sugerido))
                    .Where(New TField("S", "Sugerido_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

                    .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    .Where(New TField("P", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("S", "Sugerido_Id"))
                    .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
                    .Where(New TField("O", "Suc_Id"), OperadoresFiltros.Igual, New TField("P", "Suc_Id"))
                    .Where(New TField("O", "Orden_Id"), OperadoresFiltros.Igual, New TField("P", "Documento_Id"))

                    .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
                    .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("O", "Suc_Id"))
                    .Where(New TField("D", "Orden_Id"), OperadoresFiltros.Igual, New TField("O", "Orden_Id"))

                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
                    .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("O", "Suc_Id"))

                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))


            End Select
        End With

    End Sub

    ''' <summary>
    ''' A null table adds nothing to _Datos, so the report gets no "ArticuloSugerido" table rather
    ''' than an error.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)

        If Not IsNothing(Dt) Then
            ' The name is set before copying so the copy added to _Datos carries it as well.
            Dt.TableName = "ArticuloSugerido"
            Me._Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim TmpDt As New DataTable("ArticuloSugerido")

        ' DataTable.Copy duplicates both schema and rows. _Datos therefore receives its own table,
        ' which matters because a DataTable can belong to only one DataSet.
        TmpDt = Dt.Copy

        Return TmpDt

    End Function

End Class
