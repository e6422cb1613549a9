' Builds a report of logged price changes as the union of seven queries over the price-change log
' table Inv_Bitacora_Ent_Cambio_Precio (alias A). Each query keeps one Documento_Tipo and tags its
' rows with a fixed Forma_Cambio label. All seven apply the same company, branch, optional article
' and date filters from _Param. Each shows the price pair picked by Precio_Seleccionado under the
' shared aliases Bit_Precio and Bit_Precio_Ant. Four queries find the user through a document
' header table joined on Documento_id, and the other three take the user straight from the log
' row. LlenarDataSet, overriding the base hook, stores a renamed copy of the DataTable it receives
' in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
''' <summary>
''' Report class that only supplies its union query and how the result lands in the DataSet. _Param,
''' _Transaccion, _Query, _Union and _Datos are not declared here and come from TReporteBase.
''' </summary>
Public Class TRepBitacora_Precios
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the report parameters and the name DsReportes straight to TReporteBase. No state of
    ''' this class is set up here, so everything Generar_Query reads must already be reachable
    ''' through the inherited members.
    ''' </summary>
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Builds seven TQuery branches on the transaction's connection and appends them to _Union in a
    ''' fixed order. A union matches columns by position, so every branch selects the same columns
    ''' in the same order with the same aliases. There are thirteen columns when Precio_Seleccionado
    ''' is 1 to 6. Adding, removing or reordering a column in one branch means doing the same in all
    ''' seven, or the combined query no longer lines up.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' _Query is cleared because this report puts its SQL in _Union rather than in a single
        ' query.
        _Query = Nothing

        ' One TQuery per source of price changes, all bound to the connection of _Transaccion, so
        ' every branch of the union runs on that same connection.
        Dim Selec001 As New TQuery(_Transaccion.Conexion)
        Dim Selec002 As New TQuery(_Transaccion.Conexion)
        Dim Selec003 As New TQuery(_Transaccion.Conexion)
        Dim Selec004 As New TQuery(_Transaccion.Conexion)
        Dim Selec005 As New TQuery(_Transaccion.Conexion)
        Dim Selec006 As New TQuery(_Transaccion.Conexion)
        Dim Selec007 As New TQuery(_Transaccion.Conexion)

        ' Branch for changes made by cost adjustments (Documento_Tipo ACO). The header table C
        ' supplies the user who applied the document.
        With Selec001
            .Selected(New TField("A", "Emp_id", "Emp_id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Documento_Id", "Documento_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Documento_Tipo", "Documento_Tipo"))
            ' Chooses which of the six stored price pairs to report, always under the aliases
            ' Bit_Precio and Bit_Precio_Ant, so the result has fixed column names whatever pair is
            ' chosen. For example, Precio_Seleccionado = 3 selects Bit_Precio3 and
            ' Bit_Precio3_Ant. A value outside 1 to 6 matches no Case, so no price columns and no
            ' change filter are added. That happens identically in all seven branches, so the
            ' union stays aligned but carries no prices.
            Select Case _Param.Precio_Seleccionado
                Case 1
                    .Selected(New TField("A", "Bit_Precio1", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio1_Ant", "Bit_Precio_Ant"))
                    ' Keeps only log rows where the chosen price really changed. Both values are
                    ' passed through TRound with arguments 2 and 0 before the not-equal test, so
                    ' they are compared as rounded to two decimals. An entry going from 10.001 to
                    ' 10.004 compares 10.00 with 10.00 and is dropped, while 10.00 to 10.05 stays.
                    .Where(New TRound(New TField("A", "Bit_Precio1_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio1"), 2, 0))
                Case 2
                    .Selected(New TField("A", "Bit_Precio2", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio2_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio2_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio2"), 2, 0))
                Case 3
                    .Selected(New TField("A", "Bit_Precio3", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio3_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio3_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio3"), 2, 0))
                Case 4
                    .Selected(New TField("A", "Bit_Precio4", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio4_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio4_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio4"), 2, 0))
                Case 5
                    .Selected(New TField("A", "Bit_Precio5", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio5_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio5_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio5"), 2, 0))
                Case 6
                    .Selected(New TField("A", "Bit_Precio6", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio6_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio6_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio6"), 2, 0))
            End Select
            ' The columns from here on must follow the price pair in this exact order in every
            ' branch, because the union pairs them by position.
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Usuario_Id", "Usuario_Id"))
            ' The login text is exposed under the alias Usuario_Nombre, so the report's user-name
            ' column actually carries Usuario_Login.
            .Selected(New TField("D", "Usuario_Login", "Usuario_Nombre"))
            ' Constant label written into every row of this branch. Along with Documento_Tipo, it
            ' is what tells the source of a row once the seven results are merged.
            .Selected(New TValue("Ajuste Costos", "Forma_Cambio"))
            .Selected(New TField("A", "Bitacora_Fecha", "Bitacora_Fecha"))
            ' The five tables are related only through the Where equalities below, so a log row
            ' survives only if it finds its article, its branch, its header in C and the user that
            ' header names. A row missing any of these is left out of this branch.
            .From(New TFrom("Inv_Bitacora_Ent_Cambio_Precio", "A", True))
            .From(New TFrom("Articulo", "B", True))
            .From(New TFrom("Inv_Ajuste_Costo_Encabezado_Hist", "C", True))
            .From(New TFrom("Seg_Usuario", "D", True))
            .From(New TFrom("Sucursal", "S", True))
            ' Article lookup uses both Emp_Id and Articulo_Id, so an article id is matched within
            ' the same company only.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))
            ' Branch name comes from Sucursal matched on company and Suc_Id together.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))
            ' Links the log row to its cost-adjustment header. The key is company plus branch plus
            ' Documento_id, which is matched against the header's Ajuste_Id.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("C", "Suc_Id"))
            .Where(New TField("A", "Documento_id"), OperadoresFiltros.IGUAL, New TField("C", "Ajuste_Id"))
            ' The reported user is whoever the header records in Ajuste_Usuario_Aplica, not any
            ' user stored on the log row.
            .Where(New TField("C", "Ajuste_Usuario_Aplica"), OperadoresFiltros.IGUAL, New TField("D", "Usuario_Id"))
            ' Restricts every row to the single company in _Param.Empresa. The article, branch and
            ' header joins above are all tied to A.Emp_Id, so they stay inside that company too.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            ' Only branches listed in _Param.Sucursales are reported, through an IN set built by
            ' TConjunto.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            If Not _Param.TodosArticulos Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            ' Selects the log entries that came from cost adjustments. The literal must match the
            ' stored Documento_Tipo exactly as written.
            .Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.IGUAL, New TValue("ACO"))
            ' Half-open date range: Bitacora_Fecha must be at least Fecha_Inicio and below
            ' Fecha_Fin plus one day. If Fecha_Fin is midnight of day D, an entry at 23:59 on D
            ' passes because the bound is midnight of D+1. A plain at-most-Fecha_Fin test would
            ' drop it.
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Fecha_Fin itself is not changed; AddDays returns a new value used only for this
            ' bound.
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' Branch for changes made by production adjustments (Documento_Tipo AJP). It has the same
        ' shape as the cost-adjustment branch, but its header comes from
        ' Ajuste_Produccion_Encabezado.
        With Selec002
            .Selected(New TField("A", "Emp_id", "Emp_id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Documento_Id", "Documento_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Documento_Tipo", "Documento_Tipo"))
            ' The same price-pair choice as the first branch. Its cases must stay identical in
            ' every branch so the Bit_Precio columns line up across the union.
            Select Case _Param.Precio_Seleccionado
                Case 1
                    .Selected(New TField("A", "Bit_Precio1", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio1_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio1_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio1"), 2, 0))
                Case 2
                    .Selected(New TField("A", "Bit_Precio2", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio2_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio2_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio2"), 2, 0))
                Case 3
                    .Selected(New TField("A", "Bit_Precio3", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio3_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio3_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio3"), 2, 0))
                Case 4
                    .Selected(New TField("A", "Bit_Precio4", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio4_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio4_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio4"), 2, 0))
                Case 5
                    .Selected(New TField("A", "Bit_Precio5", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio5_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio5_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio5"), 2, 0))
                Case 6
                    .Selected(New TField("A", "Bit_Precio6", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio6_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio6_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio6"), 2, 0))
            End Select
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("D", "Usuario_Login", "Usuario_Nombre"))
            ' Label for rows from production adjustments.
            .Selected(New TValue("Ajuste Producción", "Forma_Cambio"))
            .Selected(New TField("A", "Bitacora_Fecha", "Bitacora_Fecha"))
            .From(New TFrom("Inv_Bitacora_Ent_Cambio_Precio", "A", True))
            .From(New TFrom("Articulo", "B", True))
            ' Header table for this source. Its Ajuste_Id and Ajuste_Usuario_Aplica are matched
            ' just as in the cost-adjustment branch.
            .From(New TFrom("Ajuste_Produccion_Encabezado", "C", True))
            .From(New TFrom("Seg_Usuario", "D", True))
            .From(New TFrom("Sucursal", "S", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("C", "Suc_Id"))
            ' The document id in the log is matched against the production adjustment header's
            ' Ajuste_Id, within the same company and branch.
            .Where(New TField("A", "Documento_id"), OperadoresFiltros.IGUAL, New TField("C", "Ajuste_Id"))
            ' The user shown is the one recorded as applying the production adjustment.
            .Where(New TField("C", "Ajuste_Usuario_Aplica"), OperadoresFiltros.IGUAL, New TField("D", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            If Not _Param.TodosArticulos Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            ' Only log entries of type AJP reach this branch.
            .Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.IGUAL, New TValue("AJP"))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' Branch for changes coming from local receipts (Documento_Tipo LOC). Its header comes
        ' from Boleta_Local_Encabezado_Hist, which is keyed by Boleta_Id.
        With Selec003
            .Selected(New TField("A", "Emp_id", "Emp_id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Documento_Id", "Documento_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Documento_Tipo", "Documento_Tipo"))
            ' Price pair selection, kept identical to the other branches for union alignment.
            Select Case _Param.Precio_Seleccionado
                Case 1
                    .Selected(New TField("A", "Bit_Precio1", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio1_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio1_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio1"), 2, 0))
                Case 2
                    .Selected(New TField("A", "Bit_Precio2", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio2_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio2_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio2"), 2, 0))
                Case 3
                    .Selected(New TField("A", "Bit_Precio3", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio3_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio3_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio3"), 2, 0))
                Case 4
                    .Selected(New TField("A", "Bit_Precio4", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio4_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio4_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio4"), 2, 0))
                Case 5
                    .Selected(New TField("A", "Bit_Precio5", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio5_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio5_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio5"), 2, 0))
                Case 6
                    .Selected(New TField("A", "Bit_Precio6", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio6_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio6_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio6"), 2, 0))
            End Select
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("D", "Usuario_Login", "Usuario_Nombre"))
            ' Label for rows from local receipts.
            .Selected(New TValue("E.Local", "Forma_Cambio"))
            .Selected(New TField("A", "Bitacora_Fecha", "Bitacora_Fecha"))
            .From(New TFrom("Inv_Bitacora_Ent_Cambio_Precio", "A", True))
            .From(New TFrom("Articulo", "B", True))
            ' Header table for local receipts. A log row whose document is not found here is
            ' dropped.
            .From(New TFrom("Boleta_Local_Encabezado_Hist", "C", True))
            .From(New TFrom("Seg_Usuario", "D", True))
            .From(New TFrom("Sucursal", "S", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("C", "Suc_Id"))
            ' The log's document id is matched to Boleta_Id instead of Ajuste_Id, because this
            ' header uses its own key column.
            .Where(New TField("A", "Documento_id"), OperadoresFiltros.IGUAL, New TField("C", "Boleta_Id"))
            ' The user comes from the receipt header's Boleta_Usuario_Aplica.
            .Where(New TField("C", "Boleta_Usuario_Aplica"), OperadoresFiltros.IGUAL, New TField("D", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            If Not _Param.TodosArticulos Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            ' Only log entries of type LOC reach this branch.
            .Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.IGUAL, New TValue("LOC"))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' Branch for changes coming from foreign receipts (Documento_Tipo EXT). It is built like
        ' the local-receipt branch but over Boleta_Exterior_Encabezado_Hist.
        With Selec004
            .Selected(New TField("A", "Emp_id", "Emp_id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Documento_Id", "Documento_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Documento_Tipo", "Documento_Tipo"))
            ' Price pair selection, kept identical to the other branches for union alignment.
            Select Case _Param.Precio_Seleccionado
                Case 1
                    .Selected(New TField("A", "Bit_Precio1", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio1_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio1_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio1"), 2, 0))
                Case 2
                    .Selected(New TField("A", "Bit_Precio2", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio2_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio2_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio2"), 2, 0))
                Case 3
                    .Selected(New TField("A", "Bit_Precio3", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio3_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio3_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio3"), 2, 0))
                Case 4
                    .Selected(New TField("A", "Bit_Precio4", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio4_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio4_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio4"), 2, 0))
                Case 5
                    .Selected(New TField("A", "Bit_Precio5", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio5_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio5_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio5"), 2, 0))
                Case 6
                    .Selected(New TField("A", "Bit_Precio6", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio6_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio6_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio6"), 2, 0))
            End Select
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("D", "Usuario_Login", "Usuario_Nombre"))
            ' Label for rows from foreign receipts.
            .Selected(New TValue("E.Exterior", "Forma_Cambio"))
            .Selected(New TField("A", "Bitacora_Fecha", "Bitacora_Fecha"))
            .From(New TFrom("Inv_Bitacora_Ent_Cambio_Precio", "A", True))
            .From(New TFrom("Articulo", "B", True))
            ' Header table for foreign receipts. It is joined on company, branch and Boleta_Id
            ' like the local one.
            .From(New TFrom("Boleta_Exterior_Encabezado_Hist", "C", True))
            .From(New TFrom("Seg_Usuario", "D", True))
            .From(New TFrom("Sucursal", "S", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("C", "Suc_Id"))
            ' Foreign receipt headers are also keyed by Boleta_Id.
            .Where(New TField("A", "Documento_id"), OperadoresFiltros.IGUAL, New TField("C", "Boleta_Id"))
            ' The user is the one stored as applying the foreign receipt.
            .Where(New TField("C", "Boleta_Usuario_Aplica"), OperadoresFiltros.IGUAL, New TField("D", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            If Not _Param.TodosArticulos Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            ' Only log entries of type EXT reach this branch.
            .Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.IGUAL, New TValue("EXT"))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' Branch for changes made from the branch catalogue (Documento_Tipo Cat). No header table
        ' is involved, so only four tables are listed and the user comes from the log row itself.
        With Selec005
            .Selected(New TField("A", "Emp_id", "Emp_id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Documento_Id", "Documento_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Documento_Tipo", "Documento_Tipo"))
            ' Price pair selection, kept identical to the other branches for union alignment.
            Select Case _Param.Precio_Seleccionado
                Case 1
                    .Selected(New TField("A", "Bit_Precio1", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio1_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio1_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio1"), 2, 0))
                Case 2
                    .Selected(New TField("A", "Bit_Precio2", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio2_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio2_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio2"), 2, 0))
                Case 3
                    .Selected(New TField("A", "Bit_Precio3", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio3_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio3_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio3"), 2, 0))
                Case 4
                    .Selected(New TField("A", "Bit_Precio4", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio4_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio4_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio4"), 2, 0))
                Case 5
                    .Selected(New TField("A", "Bit_Precio5", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio5_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio5_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio5"), 2, 0))
                Case 6
                    .Selected(New TField("A", "Bit_Precio6", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio6_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio6_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio6"), 2, 0))
            End Select
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("D", "Usuario_Login", "Usuario_Nombre"))
            ' Label for rows from the branch catalogue.
            .Selected(New TValue("Catálogo Sucursal", "Forma_Cambio"))
            .Selected(New TField("A", "Bitacora_Fecha", "Bitacora_Fecha"))
            .From(New TFrom("Inv_Bitacora_Ent_Cambio_Precio", "A", True))
            .From(New TFrom("Articulo", "B", True))
            ' Without a header table, the user join below relies on A.Usuario_Id being filled. A
            ' log row whose user is not found in Seg_Usuario is left out.
            .From(New TFrom("Seg_Usuario", "D", True))
            .From(New TFrom("Sucursal", "S", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))
            ' The user is matched straight from the log row, unlike the header-based branches
            ' above.
            .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.IGUAL, New TField("D", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            If Not _Param.TodosArticulos Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            ' The literal is written in mixed case and must match the stored Documento_Tipo value
            ' as written.
            .Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.IGUAL, New TValue("Cat"))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' Branch for bulk margin changes (Documento_Tipo MAS). Like the catalogue branch, it has
        ' no header table and takes the user from the log row.
        With Selec006
            .Selected(New TField("A", "Emp_id", "Emp_id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Documento_Id", "Documento_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Documento_Tipo", "Documento_Tipo"))
            ' Price pair selection, kept identical to the other branches for union alignment.
            Select Case _Param.Precio_Seleccionado
                Case 1
                    .Selected(New TField("A", "Bit_Precio1", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio1_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio1_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio1"), 2, 0))
                Case 2
                    .Selected(New TField("A", "Bit_Precio2", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio2_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio2_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio2"), 2, 0))
                Case 3
                    .Selected(New TField("A", "Bit_Precio3", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio3_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio3_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio3"), 2, 0))
                Case 4
                    .Selected(New TField("A", "Bit_Precio4", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio4_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio4_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio4"), 2, 0))
                Case 5
                    .Selected(New TField("A", "Bit_Precio5", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio5_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio5_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio5"), 2, 0))
                Case 6
                    .Selected(New TField("A", "Bit_Precio6", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio6_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio6_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio6"), 2, 0))
            End Select
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("D", "Usuario_Login", "Usuario_Nombre"))
            ' Label for rows from bulk margin changes.
            .Selected(New TValue("Masivo Márgenes SITE", "Forma_Cambio"))
            .Selected(New TField("A", "Bitacora_Fecha", "Bitacora_Fecha"))
            .From(New TFrom("Inv_Bitacora_Ent_Cambio_Precio", "A", True))
            .From(New TFrom("Articulo", "B", True))
            .From(New TFrom("Seg_Usuario", "D", True))
            .From(New TFrom("Sucursal", "S", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))
            ' The user comes from the log row's own Usuario_Id.
            .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.IGUAL, New TField("D", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            If Not _Param.TodosArticulos Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            ' Only log entries of type MAS reach this branch.
            .Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.IGUAL, New TValue("MAS"))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' Branch for changes made from inventory prices (Documento_Tipo Pre). It also has no
        ' header table and reads the user from the log row.
        With Selec007
            .Selected(New TField("A", "Emp_id", "Emp_id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Documento_Id", "Documento_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Documento_Tipo", "Documento_Tipo"))
            ' Price pair selection, kept identical to the other branches for union alignment.
            Select Case _Param.Precio_Seleccionado
                Case 1
                    .Selected(New TField("A", "Bit_Precio1", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio1_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio1_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio1"), 2, 0))
                Case 2
                    .Selected(New TField("A", "Bit_Precio2", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio2_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio2_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio2"), 2, 0))
                Case 3
                    .Selected(New TField("A", "Bit_Precio3", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio3_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio3_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio3"), 2, 0))
                Case 4
                    .Selected(New TField("A", "Bit_Precio4", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio4_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio4_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio4"), 2, 0))
                Case 5
                    .Selected(New TField("A", "Bit_Precio5", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio5_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio5_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio5"), 2, 0))
                Case 6
                    .Selected(New TField("A", "Bit_Precio6", "Bit_Precio"))
                    .Selected(New TField("A", "Bit_Precio6_Ant", "Bit_Precio_Ant"))
                    .Where(New TRound(New TField("A", "Bit_Precio6_Ant"), 2, 0), OperadoresFiltros.DIFERENTE, New TRound(New TField("A", "Bit_Precio6"), 2, 0))
            End Select
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("D", "Usuario_Login", "Usuario_Nombre"))
            ' Label for rows from inventory prices.
            .Selected(New TValue("Precios Inventario", "Forma_Cambio"))
            .Selected(New TField("A", "Bitacora_Fecha", "Bitacora_Fecha"))
            .From(New TFrom("Inv_Bitacora_Ent_Cambio_Precio", "A", True))
            .From(New TFrom("Articulo", "B", True))
            .From(New TFrom("Seg_Usuario", "D", True))
            .From(New TFrom("Sucursal", "S", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("S", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("S", "Suc_Id"))
            ' The user comes from the log row's own Usuario_Id.
            .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.IGUAL, New TField("D", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            If Not _Param.TodosArticulos Then .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            ' Mixed-case literal that must match the stored Documento_Tipo value exactly as
            ' written.
            .Where(New TField("A", "Documento_Tipo"), OperadoresFiltros.IGUAL, New TValue("Pre"))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            ' Only this last branch declares an ordering, by article id ascending, and none of the
            ' other six does. Any change to the sort belongs here, on the branch added last to the
            ' union.
            .OrdenBy("A", "Articulo_Id", TipoOrden.ASCENDENTE)
        End With

        ' The branches are appended in this fixed order. A new source of price changes needs its
        ' own TQuery built with the same columns, followed by its own AddSql call here.
        _Union.AddSql(Selec001)   'AJUSTE  COSTOS
        _Union.AddSql(Selec002)   'AJUSTE PRODUCCION
        _Union.AddSql(Selec003)  'BOLETA LOCAL
        _Union.AddSql(Selec004)  'BOLETA EXTERIOR
        _Union.AddSql(Selec005)  'CATALOGO SUCURSAL
        _Union.AddSql(Selec006)  'MASIVOS MARGENES SITE
        _Union.AddSql(Selec007)  'PRECIOS INVENTARIO
    End Sub

    ''' <summary>
    ''' Receives the result table. When it is Nothing, _Datos is left without a table. Each call
    ''' with a result adds a table named CorteVentas, so a second such call on the same _Datos would
    ''' be rejected by DataTableCollection.Add with a DuplicateNameException.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then _Datos.Tables.Add(GenerarEncabezado(Dt))
    End Sub

    ''' <summary>
    ''' Returns a copy of Dt, with schema and rows as DataTable.Copy produces them, that carries the
    ''' name CorteVentas. A DataTable already owned by a DataSet cannot be added to another one,
    ''' while the fresh copy belongs to none, so _Datos can always take it.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim dt2 As New DataTable("CorteVentas")
        ' Renaming the source before copying is what gives the copy its name. The caller's Dt also
        ' keeps the name CorteVentas afterwards.
        Dt.TableName = "CorteVentas"
        dt2 = Dt.Copy
        Return dt2
    End Function
End Class
