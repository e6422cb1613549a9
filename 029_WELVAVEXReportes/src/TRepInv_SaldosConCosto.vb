' Two inventory reports built on TReporteBase. The first builds a query over company, branch,
' warehouse, article-by-warehouse, article and category tables, filtered by the report parameters
' and by a condition on summed existence, then copies the result into a fixed-column table. The
' second calls the stored procedure Rep_Inv_ExistenciasCosto once per chunk of the selected
' article list and accumulates every chunk's rows in one table. In it, Generar sets
' Subconjunto_Articulo before each Generar_Query call, because the query reads that field to pick
' its article parameter.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos

''' <summary>
''' Location report listing each article's warehouse position (AxB_Posicion_A1 to A3) with its
''' summed existence.
''' </summary>
Public Class TRepInv_LocalizacionDeArticulos
    Inherits TReporteBase

    Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' The aliases E, S, B, AXB, A and C used in the Selected, Where and OrdenBy calls must
        ' match the aliases declared in the From calls below.
        With _Query
            'Selected--------------------------------------------------------------------------------------------------
            .Selected(New TField("E", "Emp_ID", "Emp_ID"))
            .Selected(New TField("E", "Emp_Nombre", "Emp_Nombre"))
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("AXB", "Bodega_ID", "Bodega_ID"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("C", "Categoria_ID", "Categoria_Id"))
            .Selected(New TField("C", "Categoria_Nombre", "Categoria_Nombre"))
            ' The main article code is returned under the alias Articulo_Id, which
            ' GenerarEncabezado reads back and stores in a String column.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("AXB", "AxB_Posicion_A1", "AxB_Posicion_A1"))
            .Selected(New TField("AXB", "AxB_Posicion_A2", "AxB_Posicion_A2"))
            .Selected(New TField("AXB", "AxB_Posicion_A3", "AxB_Posicion_A3"))
            ' Existence is the only aggregated column, and the same TSum expression is repeated in
            ' every Having case below.
            .Selected(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"))

            'From------------------------------------------------------------------------------------------------------
            .From(New TFrom("Empresa", "E", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Articulo_x_Bodega", "AXB", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Categoria_Articulo", "C", True))

            'Where-----------------------------------------------------------------------------------------------------
            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("AXB", "Bodega_ID"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("C", "Categoria_ID"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
            If _Param.TodosArticulos = False Then
                .Where(New TField("AXB", "Articulo_ID"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            'Join
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("B", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("AXB", "Emp_ID"), OperadoresFiltros.Igual, New TField("B", "Emp_ID"))
            .Where(New TField("AXB", "Suc_ID"), OperadoresFiltros.Igual, New TField("B", "Suc_ID"))
            .Where(New TField("AXB", "Bodega_ID"), OperadoresFiltros.Igual, New TField("B", "Bodega_ID"))

            'Having
            Select Case _Param.Cantidad_Existencia
                Case 0 ' Positivas, diferente de cero
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
                Case 1 ' Positivas y/o cero
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(0))
                Case 2 ' Negativas, diferente de cero
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Menor, New TValue(0))
                Case 3 ' Negativas y/o cero
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(0))
                Case 4 ' Existencia igual a Cero
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Igual, New TValue(0))
                Case 5 ' Existencia diferente de Cero
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
                Case 6
                    'SubQuery automático
            End Select

            'Join
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Categoria_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A null table adds nothing. Otherwise the rows are copied into a new table from
    ''' GenerarEncabezado, and that copy, not Dt, is what goes into _Datos.
    ''' </summary>
    Protected Overrides Sub LLenarDataSet(ByVal Dt As DataTable)
        If IsNothing(Dt) Then
            Exit Sub
        End If
        Dt.TableName = "LocalizacionDeArticulos"
        _Datos.Tables.Add(GenerarEncabezado(Dt))
    End Sub

    ''' <summary>
    ''' Copies each source row by column name into a table with fixed types. The three position
    ''' fields are renamed PosicionX, PosicionY and PosicionZ. A value that can't be stored in a
    ''' column's type makes the assignment throw.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Reporte As New DataTable("LocalizacionDeArticulos")

        With Dt_Reporte
            With .Columns
                .Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
                .Add(New DataColumn("Emp_Nombre", Type.GetType("System.String")))
                .Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
                .Add(New DataColumn("Suc_Nombre", Type.GetType("System.String")))
                .Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
                .Add(New DataColumn("Bodega_Nombre", Type.GetType("System.String")))
                .Add(New DataColumn("Categoria_Id", Type.GetType("System.Int32")))
                .Add(New DataColumn("Categoria_Nombre", Type.GetType("System.String")))
                .Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
                .Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
                .Add(New DataColumn("AXB_Existencia", Type.GetType("System.Int32")))
                .Add(New DataColumn("PosicionX", Type.GetType("System.String")))
                .Add(New DataColumn("PosicionY", Type.GetType("System.String")))
                .Add(New DataColumn("PosicionZ", Type.GetType("System.String")))
            End With
        End With

        ' The caller already rejects a null table, but this check lets the function return an
        ' empty, typed table on its own.
        If Not IsNothing(Dt) Then
            For Each Rw_Fuente As DataRow In Dt.Rows
                Dim Rw_Reporte As DataRow = Dt_Reporte.NewRow
                Rw_Reporte("Emp_Id") = Rw_Fuente.Item("Emp_ID")
                Rw_Reporte("Emp_Nombre") = Rw_Fuente.Item("Emp_Nombre")
                Rw_Reporte("Suc_Id") = Rw_Fuente.Item("Suc_ID")
                Rw_Reporte("Suc_Nombre") = Rw_Fuente.Item("Suc_Nombre")
                Rw_Reporte("Bodega_Id") = Rw_Fuente.Item("Bodega_ID")
                Rw_Reporte("Bodega_Nombre") = Rw_Fuente.Item("Bodega_Nombre")
                Rw_Reporte("Articulo_Id") = Rw_Fuente.Item("Articulo_ID")
                Rw_Reporte("Articulo_Nombre") = Rw_Fuente.Item("Articulo_Nombre")
                Rw_Reporte("AXB_Existencia") = Rw_Fuente.Item("AXB_Existencia")
                Rw_Reporte("Categoria_Id") = Rw_Fuente.Item("Categoria_Id")
                Rw_Reporte("Categoria_Nombre") = Rw_Fuente.Item("Categoria_Nombre")
                Rw_Reporte("PosicionX") = Rw_Fuente.Item("AxB_Posicion_A1")
                Rw_Reporte("PosicionY") = Rw_Fuente.Item("AxB_Posicion_A2")
                Rw_Reporte("PosicionZ") = Rw_Fuente.Item("AxB_Posicion_A3")

                Dt_Reporte.Rows.Add(Rw_Reporte)
            Next
        End If

        Return Dt_Reporte
    End Function

End Class

''' <summary>
''' Existence-with-cost report that calls a stored procedure instead of building a query, splitting
''' long article lists into several calls.
''' </summary>
Public Class TRepInv_SaldosConCosto
    Inherits TReporteBase
    ''' <summary>
    ''' Holds the article codes for the current procedure call. Generar writes it and Generar_Query
    ''' reads it.
    ''' </summary>
    Private Subconjunto_Articulo As String = ""

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Returns False with _Msg_error set on an empty selection, a procedure failure or an
    ''' exception. Returns True after every chunk has loaded.
    ''' </summary>
    Public Overrides Function Generar() As Boolean
        Try
            Dim Lista_Art As String
            Lista_Art = _Param.Articulos

            ' Quotes are stripped so the length counts only codes and commas. For example,
            ' "'A1','B2'" becomes "A1,B2". A list that is empty after stripping is rejected unless
            ' all articles are requested.
            Lista_Art = Lista_Art.Replace("'", "")
            If Lista_Art = "" And _Param.TodosArticulos = False Then
                _Msg_error = "No hay artículos seleccionados"
                Return False
            End If

            Do
                If _Param.TodosArticulos = False Then
                    ' Cuts at the last comma within 2000 characters. For example, with 2500
                    ' characters and the last comma at index 1995, the 4-character partial code
                    ' after it goes back in front of the remaining 500 characters (504), and the
                    ' chunk keeps its first 1995 characters. A 2000-character prefix with no comma
                    ' makes Substring(0, -1) throw, which the Catch turns into False.
                    If Lista_Art.Length > 2000 Then
                        Subconjunto_Articulo = Lista_Art.Substring(0, 2000)
                        Lista_Art = Lista_Art.Substring(2000, Lista_Art.Length - 2000)
                        Lista_Art = Subconjunto_Articulo.Substring(Subconjunto_Articulo.LastIndexOf(",") + 1, Subconjunto_Articulo.Length - Subconjunto_Articulo.LastIndexOf(",") - 1) & Lista_Art
                        Subconjunto_Articulo = Subconjunto_Articulo.Substring(0, Subconjunto_Articulo.LastIndexOf(","))
                    Else
                        Subconjunto_Articulo = Lista_Art
                        Lista_Art = ""
                    End If
                End If
                ' Rebuilt on every pass, because Generar_Query clears the procedure and then adds
                ' the current chunk.
                Generar_Query()

                ' Stops at the first failing chunk. Rows already merged from earlier chunks stay
                ' in _Datos.
                If Not _Store_Procedure.Execute Then
                    Save_Msg(Me, _Store_Procedure.MSG_Error, "Generar")
                    _SQL = _Store_Procedure.SQL
                    _Msg_error = _Store_Procedure.MSG_Error
                    Return False
                Else
                    LlenarDataSet(_Store_Procedure.Data)
                End If
            Loop Until Lista_Art = "" Or _Param.TodosArticulos = True

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _Msg_error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parameters are added in a fixed positional order: company, branches, warehouses, articles,
    ''' then the existence condition.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        With _Store_Procedure
            .Clear()
            .ResultData = True
            .SpName = "Rep_Inv_ExistenciasCosto"

            .Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
            .Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
            .Param(New TConjuntoString(_Param.Bodegas), TTipoParamSP.Input)


            ' A single-space value stands for all articles in place of a code list.
            If _Param.TodosArticulos = True Then
                .Param(New TValue(" "), TTipoParamSP.Input)
            Else
                .Param(New TConjuntoString(Subconjunto_Articulo), TTipoParamSP.Input)
            End If


            ' The condition goes to the procedure as text. For example, option 3 sends "<= 0" and
            ' option 6 sends a single space. A value outside 0 to 6 adds no fifth parameter.
            Select Case _Param.Cantidad_Existencia
                Case 0 ' Positivas
                    .Param(New TValue("> 0"), TTipoParamSP.Input)
                Case 1 ' Positivas y/o cero
                    .Param(New TValue(">= 0"), TTipoParamSP.Input)
                Case 2 ' Negativas, diferente de cero
                    .Param(New TValue("< 0"), TTipoParamSP.Input)
                Case 3 ' Negativas y /o cero
                    .Param(New TValue("<= 0"), TTipoParamSP.Input)
                Case 4 ' Existencia igual a Cero
                    .Param(New TValue("= 0"), TTipoParamSP.Input)
                Case 5 ' Existencia diferente de Cero
                    .Param(New TValue("<>0"), TTipoParamSP.Input)
                Case 6
                    .Param(New TValue(" "), TTipoParamSP.Input)

                    'SubQuery automático

            End Select


        End With
    End Sub

    ''' <summary>
    ''' The first chunk's table is renamed SaldoConCosto and added. Later chunks are merged into
    ''' table 0 as copies, so rows from all chunks pile up in one table, and they are appended
    ''' unless that table defines a primary key.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If IsNothing(Dt) Then
            Exit Sub
        End If

        If _Datos.Tables.Count = 0 Then
            Dt.TableName = "SaldoConCosto"
            _Datos.Tables.Add(Dt)
        Else
            _Datos.Tables(0).Merge(Dt.Copy)
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy of the given table with an added Titulo column, which has no type given and
    ''' so defaults to String.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Reporte As New DataTable("SaldoConCosto")

        Dt_Reporte = Dt.Copy
        Dt_Reporte.Columns.Add("Titulo")
        Return Dt_Reporte
    End Function

End Class
