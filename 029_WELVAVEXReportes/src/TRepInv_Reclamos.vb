' Builds the query for a claims report over the Inv_Reclamo table (alias IR) and hands its result
' to the dataset. Generar_Query fills the inherited _Query: it defines computed columns first
' (CASE translations, concatenations and totals), then the joins that supply names for articles,
' users, branches and reasons, then the filters taken from _Param. LlenarDataSet receives a
' DataTable, names it "Reclamos" and adds a detached copy of it to the inherited _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TRepInv_Reclamos
    Inherits TReporteBase
    '------------------------------------------------------------------------------
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    '------------------------------------------------------------------------------
    Protected Overrides Sub Generar_Query()
        ' The creator's numeric id is cast to varchar so it can be joined with the user's name
        ' from SU, using " - " as the separator.
        Dim _Query_Creado_Por As New TConcat(New TCast(New TField("IR", "Usuario_Crea"), TypeField.Varchar), New TField("SU", "Usuario_Nombre"), "Creado_por", " - ")
        ' Rows whose origin branch is in the selected branch list are labelled "Enviado" and all
        ' others "Recibido". _Param.Sucursales is placed into the SQL text as written.
        Dim _Query_Tipo_Reclamo As New TCase(New TField("", ""), New TValue("Recibido"), "Tipo_Reclamo")
        With _Query_Tipo_Reclamo
            .AddWhen(New TField("", "IR.Suc_Id_Origen In (" & _Param.Sucursales & ")"), New TValue("Enviado"))
        End With

        ' Translates the two-letter status code into a word; any code not listed here becomes an
        ' empty string.
        Dim _Query_Estado As New TCase(New TField("IR", "Estado"), New TValue(""), "Estado")
        'AN, RE, GU
        With _Query_Estado
            .AddWhen(New TValue("GU"), New TValue("Guardado"))
            .AddWhen(New TValue("AP"), New TValue("Aplicado"))
            .AddWhen(New TValue("AN"), New TValue("Anulado"))
            .AddWhen(New TValue("RE"), New TValue("Resuelto"))
        End With
        ' Any Solucion value outside the three listed falls back to "Pendiente".
        Dim _Query_Solucion As New TCase(New TField("IR", "Solucion"), New TValue("Pendiente"), "Solucion")
        With _Query_Solucion
            .AddWhen(New TValue("Pendiente"), New TValue("Pendiente"))
            .AddWhen(New TValue("Procede"), New TValue("Procede"))
            .AddWhen(New TValue("No Procede"), New TValue("No Procede"))
        End With
        ' When the article id equals its principal code, the id is shown; otherwise the principal
        ' code is shown. A null Articulo_Id is compared as an empty string.
        Dim _Query_Articulo_Id As New TCase(New TIsNull(New TField("A", "Articulo_Id"), New TValue("")), New TField("A", "Articulo_Codigo_Principal"), "Articulo_Id")
        With _Query_Articulo_Id
            .AddWhen(New TField("A", "Articulo_Codigo_Principal"), New TField("A", "Articulo_Id"))
        End With
        ' A solution date stored as 01/01/1900 is output as NULL; every other date passes through
        ' unchanged.
        Dim _Query_Fecha_Solucion As New TCase(New TField("IR", "Fecha_Solucion"), New TField("IR", "Fecha_Solucion"), "Fecha_Solucion")
        With _Query_Fecha_Solucion
            .AddWhen(New TValue("01/01/1900"), New TField("", "NULL"))
        End With

        ' A null solver is treated as 0 and shown as an empty string; otherwise the id and the
        ' solver's name are combined. This relies on the left join to SUAux further down.
        Dim _Query_Usuario_Soluciona As New TCase(New TIsNull(New TField("IR", "Usuario_Soluciona"), New TValue(0)), New TField("", "Cast(IR.Usuario_Soluciona As Varchar) + ' - ' + SUAux.Usuario_Nombre"), "Solucionado_por")
        With _Query_Usuario_Soluciona
            .AddWhen(New TValue(0), New TValue(""))
        End With

        ' Signed per-row totals; for example, cost 2.5 with quantity -4 gives -10. The SELECT
        ' wraps both totals in TAbs, so the report shows 10.
        Dim _Query_Cantidad_Costo_Total As New TExpOperation(New TField("IR", "Costo_Unitario"), OperacionExp.Mult, New TField("IR", "Cantidad_Reclamo"), "Costo_Total")
        Dim _Query_Cantidad_Precio_Total As New TExpOperation(New TField("IR", "Precio_Unitario"), OperacionExp.Mult, New TField("IR", "Cantidad_Reclamo"), "Precio_Total")

        Dim _Join_Articulo As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)
        With _Join_Articulo
            .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("IR", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
        End With

        ' Inner join, so a claim whose creator has no row in Seg_Usuario drops out of the report.
        Dim _Join_Usuario As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "SU", True)
        With _Join_Usuario
            .Where(New TField("IR", "Usuario_Crea"), OperadoresFiltros.Igual, New TField("SU", "Usuario_Id"))
        End With

        Dim _Join_Sucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
        With _Join_Sucursal
            .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("IR", "Suc_Id_Origen"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
        End With

        ' A second alias on Sucursal resolves the destination branch name, separately from S,
        ' which resolves the origin branch.
        Dim _Join_Sucursal_Aux As New TJoin(TTipoJoin.Inner, "Sucursal", "SAux", True)
        With _Join_Sucursal_Aux
            .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("SAux", "Emp_Id"))
            .Where(New TField("IR", "Suc_Id_Destino"), OperadoresFiltros.Igual, New TField("SAux", "Suc_Id"))
        End With

        ' Left join, so unsolved claims with no solver are kept in the report.
        Dim _Join_Usuario_Soluciona As New TJoin(TTipoJoin.Left, "Seg_Usuario", "SUAux", True)
        With _Join_Usuario_Soluciona
            .Where(New TField("IR", "Usuario_Soluciona"), OperadoresFiltros.Igual, New TField("SUAux", "Usuario_Id"))
        End With

        Dim _Join_Motivo As New TJoin(TTipoJoin.Inner, "Motivo_Reclamo", "M", True)
        With _Join_Motivo
            .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            .Where(New TField("IR", "Motivo_Id"), OperadoresFiltros.Igual, New TField("M", "Motivo_Id"))
        End With

        ' Only claims of type "Pedido" show their Pedido_Id; all other types show "0".
        Dim _Query_Numero_Pedido As New TCase(New TField("IR", "Tipo"), New TValue("0"), "Num_Pedido")
        With _Query_Numero_Pedido
            .AddWhen(New TValue("Pedido"), New TField("IR", "Pedido_Id"))
        End With

        With _Query
            .Selected(New TField("IR", "No_Reclamo"))
            .Selected(New TField("IR", "Fecha"))
            .Selected(_Query_Creado_Por)
            .Selected(_Query_Tipo_Reclamo)
            .Selected(_Query_Estado)
            .Selected(New TField("IR", "Suc_Id_Origen"))
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("IR", "Suc_Id_Destino"))
            ' This column is aliased because S and SAux both expose Suc_Nombre, and the result
            ' would otherwise contain two columns with the same name.
            .Selected(New TField("SAux", "Suc_Nombre", "Suc_Nombre_Destino"))
            .Selected(New TField("IR", "Tipo"))
            .Selected(New TField("IR", "No_Documento"))
            .Selected(_Query_Articulo_Id)
            .Selected(New TField("A", "Articulo_Nombre", "Articulo"))
            .Selected(New TField("IR", "Cantidad_Enviada"))
            .Selected(New TField("IR", "Cantidad_Recibida"))
            .Selected(New TField("IR", "Cantidad_Reclamo"))
            .Selected(New TField("IR", "Costo_Unitario"))
            .Selected(New TAbs(_Query_Cantidad_Costo_Total, "Costo_Total"))
            .Selected(New TField("IR", "Precio_Unitario"))
            .Selected(New TAbs(_Query_Cantidad_Precio_Total, "Precio_Total"))
            .Selected(New TConcat("IR", "Motivo_Id", "M", "Motivo_Descripcion", "Motivo", "-"))
            .Selected(New TField("IR", "Fecha_Vencimiento", "Vencimiento"))
            .Selected(New TUpper(New TField("IR", "Observaciones"), "Observaciones"))
            .Selected(_Query_Solucion)
            .Selected(_Query_Fecha_Solucion)
            .Selected(_Query_Usuario_Soluciona)
            .Selected(New TUpper(New TField("IR", "Comentarios"), "Comentarios"))
            .Selected(_Query_Numero_Pedido)
            .Selected(New TUpper(New TField("IR", "Condicion_Danio"), "Condicion_Danio"))
            .Selected(New TField("IR", "Fecha_Aplicacion"))
            .From(New TFrom("Inv_Reclamo", "IR", True))
            .From(_Join_Articulo)
            .From(_Join_Usuario)
            .From(_Join_Sucursal)
            .From(_Join_Sucursal_Aux)
            .From(_Join_Usuario_Soluciona)
            .From(_Join_Motivo)
            .Where(New TField("IR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            ' Enviado 0 filters by origin branch and 1 by destination branch. Any other value adds
            ' no branch filter at all.
            If _Param.Enviado = 0 Then
                .Where(New TField("IR", "Suc_Id_Origen"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ElseIf _Param.Enviado = 1 Then
                .Where(New TField("IR", "Suc_Id_Destino"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            End If
            .Where(New TField("IR", "Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Using strictly-less-than the day after Fecha_Fin makes the end day inclusive for any
            ' time of day: an end day D keeps every row before D+1 00:00.
            .Where(New TField("IR", "Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            ' "TO" selects a status set instead of a single code. The inner quote pairs split the
            ' text into separate codes: AP and RE only when Enviado is 1, otherwise GU, AP, RE and
            ' AN.
            If _Param.Estado <> "TO" Then
                .Where(New TField("IR", "Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            Else
                If _Param.Enviado = 1 Then
                    .Where(New TField("IR", "Estado"), OperadoresFiltros.En, New TConjuntoString("AP','RE"))
                Else
                    .Where(New TField("IR", "Estado"), OperadoresFiltros.En, New TConjuntoString("GU','AP','RE','AN"))
                End If
            End If

            .OrdenBy(New TField("IR", "Suc_Id_Origen"), TipoOrden.Ascendente)
            .OrdenBy(New TField("IR", "Suc_Id_Destino"), TipoOrden.Ascendente)
            .OrdenBy(New TField("IR", "No_Reclamo"), TipoOrden.Ascendente)
        End With
    End Sub
    '------------------------------------------------------------------------------

    Protected Overrides Sub LlenarDataSet(ByVal pDtReclamos As DataTable)
        ' A Nothing table leaves _Datos unchanged.
        If Not IsNothing(pDtReclamos) Then
            pDtReclamos.TableName = "Reclamos"
            _Datos.Tables.Add(Generar_Encabezado(pDtReclamos))
        End If
    End Sub
    '------------------------------------------------------------------------------
    Private Function Generar_Encabezado(ByVal pDtReclamos As DataTable) As DataTable
        ' DataTable.Copy returns a new table with the same schema, rows and the name "Reclamos",
        ' and it belongs to no DataSet, so it can be added to _Datos. The table created on the
        ' line above is replaced by this copy.
        Dim _Dt As New DataTable("Reclamos")
        _Dt = pDtReclamos.Copy
        Return _Dt
    End Function


End Class
