' Builds the query for a CEDI dispatch-effectiveness report that sets suggested, ordered and
' audited (dispatched) quantities side by side per CEDI, branch, order and article. Generar_Query
' puts three selects into _Union: dispatches in applied states, dispatches in state NO dated by
' annulment, and approved suggestions with zero quantity. It then reads that union as tmp and
' joins branch and article catalogs to add names and difference and ratio columns. LlenarDataSet
' takes a result DataTable and stores a renamed copy of it in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros

Public Class TRep_Inv_Desp_EfectividadCEDI
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Every join and sub-select is built first and only then attached, because _Query's FROM
    ''' refers to the union through the alias tmp and to the joins by the aliases declared here.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        ' NP, P and T become the three parts of _Union; each selects the same eight columns in the
        ' same order, since the union stacks rows by position.
        Dim NP As New TQuery(_Transaccion.Conexion)
        Dim P As New TQuery(_Transaccion.Conexion)
        Dim T As New TQuery(_Transaccion.Conexion)
        ' Header-to-detail join on five keys including SubPedido_Id; the same join1 and join2
        ' objects are attached to both NP and P.
        Dim join1 As New TJoin(TTipoJoin.Inner, "Inv_Despacho_Detalle", "IDD", True)

        With join1
            .Where(New TField("IDE", "Emp_Id"), OperadoresFiltros.Igual, New TField("IDD", "Emp_Id"))
            .Where(New TField("IDE", "CEDI_Id"), OperadoresFiltros.Igual, New TField("IDD", "CEDI_Id"))
            .Where(New TField("IDE", "Suc_Id"), OperadoresFiltros.Igual, New TField("IDD", "Suc_Id"))
            .Where(New TField("IDE", "Pedido_Id"), OperadoresFiltros.Igual, New TField("IDD", "Pedido_Id"))
            .Where(New TField("IDE", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("IDD", "SubPedido_Id"))
        End With

        ' Matches a dispatched article to its order line on company, branch, order and article
        ' only; neither CEDI nor sub-order is part of this key.
        Dim join2 As New TJoin(TTipoJoin.Inner, "Pedido_Detalle", "PE", True)

        With join2
            .Where(New TField("IDD", "Emp_Id"), OperadoresFiltros.Igual, New TField("PE", "Emp_Id"))
            .Where(New TField("IDD", "Suc_Id"), OperadoresFiltros.Igual, New TField("PE", "Suc_Id"))
            .Where(New TField("IDD", "Pedido_Id"), OperadoresFiltros.Igual, New TField("PE", "Pedido_Id"))
            .Where(New TField("IDD", "Articulo_Id"), OperadoresFiltros.Igual, New TField("PE", "Articulo_Id"))
        End With

        ' The CEDI is itself a Sucursal row, so tmp.CEDI_Id is matched against S2.Suc_Id to fetch
        ' the CEDI's name for the CEDI column.
        Dim join3 As New TJoin(TTipoJoin.Inner, "Sucursal", "S2", True)

        With join3
            .Where(New TField("tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("S2", "Emp_Id"))
            .Where(New TField("tmp", "CEDI_Id"), OperadoresFiltros.Igual, New TField("S2", "Suc_Id"))
        End With

        ' Second join to Sucursal under alias S, this time on the receiving branch, giving the
        ' Sucursal name column.
        Dim join4 As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)

        With join4
            .Where(New TField("tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("tmp", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
        End With

        ' join5 through join10 walk the article's catalog chain; joins 6 to 10 key on A, so they
        ' must be added after join5.
        Dim join5 As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)

        With join5
            .Where(New TField("tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("tmp", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
        End With

        Dim join6 As New TJoin(TTipoJoin.Inner, "Departamento", "DE", True)

        With join6
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("DE", "Emp_Id"))
            .Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField("DE", "Depto_Id"))
        End With

        Dim join7 As New TJoin(TTipoJoin.Inner, "Casa", "CA", True)

        With join7
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("CA", "Emp_Id"))
            .Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TField("CA", "Casa_Id"))
        End With

        Dim join8 As New TJoin(TTipoJoin.Inner, "Marca", "MA", True)

        With join8
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("MA", "Emp_Id"))
            .Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TField("MA", "Marca_Id"))
        End With

        Dim join9 As New TJoin(TTipoJoin.Inner, "Categoria_Articulo", "CAT", True)

        With join9
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("CAT", "Emp_Id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("CAT", "Categoria_Id"))
        End With

        ' A subcategory is only unique inside its category, hence the three-part key.
        Dim join10 As New TJoin(TTipoJoin.Inner, "SubCategoria_Articulo", "Sub1", True)

        With join10
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("Sub1", "Emp_Id"))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("Sub1", "Categoria_Id"))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("Sub1", "SubCategoria_Id"))
        End With

        ' Only used by T, to reach the per-branch suggested quantities of each suggestion header.
        Dim join11 As New TJoin(TTipoJoin.Inner, "Sugerido_Detalle", "SD", True)

        With join11
            .Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SD", "Emp_Id"))
            .Where(New TField("SE", "Sugerido_Id"), OperadoresFiltros.Igual, New TField("SD", "Sugerido_Id"))
        End With

        Dim estado As String

        ' Four status codes joined by quote-comma-quote separators, handed to TConjuntoString for
        ' NP's IN filter on Desp_Estado.
        estado = "AP','RU','RE','EN"

        With NP
            .Selected(New TField("IDE", "Emp_Id"))
            .Selected(New TField("IDE", "CEDI_Id"))
            .Selected(New TField("IDE", "Suc_Id"))
            .Selected(New TField("IDE", "Pedido_Id"))
            .Selected(New TField("IDD", "Articulo_Id"))
            .Selected(New TField("PE", "Detalle_Sugerido"))
            .Selected(New TField("IDD", "Detalle_Cantidad_Pedida"))
            .Selected(New TField("IDD", "Detalle_Cantidad_Auditada"))
            .From(New TFrom("Inv_Despacho_Encabezado", "IDE", True))
            .From(join1)
            .From(join2)
            .Where(New TField("IDE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("IDE", "Cedi_Id"), OperadoresFiltros.En, New TConjunto(_Param.Cedis))
            .Where(New TField("IDE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("IDE", "Desp_Estado"), OperadoresFiltros.En, New TConjuntoString(estado))
            ' Style 112 turns the datetime into yyyymmdd text, dropping the time of day, so the
            ' filter compares whole days as strings against the period parameters.
            .Where(New TField("Convert(varchar(10), IDE.Desp_Fecha_Aplicado, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' The upper bound is Fecha_Fin and is compared inclusively.
            .Where(New TField("Convert(varchar(10), IDE.Desp_Fecha_Aplicado, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

        ' Same columns and joins as NP, but for dispatches in state NO, and the period is tested
        ' against the annulment date instead of the applied date.
        With P
            .Selected(New TField("IDE", "Emp_Id"))
            .Selected(New TField("IDE", "CEDI_Id"))
            .Selected(New TField("IDE", "Suc_Id"))
            .Selected(New TField("IDE", "Pedido_Id"))
            .Selected(New TField("IDD", "Articulo_Id"))
            .Selected(New TField("PE", "Detalle_Sugerido"))
            .Selected(New TField("IDD", "Detalle_Cantidad_Pedida"))
            .Selected(New TField("IDD", "Detalle_Cantidad_Auditada"))
            .From(New TFrom("Inv_Despacho_Encabezado", "IDE", True))
            .From(join1)
            .From(join2)
            .Where(New TField("IDE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("IDE", "Cedi_Id"), OperadoresFiltros.En, New TConjunto(_Param.Cedis))
            .Where(New TField("IDE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("IDE", "Desp_Estado"), OperadoresFiltros.Igual, New TValue("'NO'"))
            .Where(New TField("Convert(varchar(10), IDE.Desp_Fecha_Anulado, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), IDE.Desp_Fecha_Anulado, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

        ' Suggestion lines that never reached a dispatch: type 1, state AP, with Cantidad 0 and a
        ' positive Sugerido.
        With T
            .selected(New TField("SE", "Emp_Id"))
            ' Sugerido_Recibe_CEDI is aliased CEDI_Id so it lines up with the second column of NP
            ' and P.
            .selected(New TField("SE", "Sugerido_Recibe_CEDI", "CEDI_Id"))
            .selected(New TField("SD", "Suc_Id"))
            ' Constant zeros fill the order and quantity columns, so these rows show no order and
            ' nothing ordered or dispatched.
            .selected(New TValue(0, "Pedido_Id"))
            .selected(New TField("SD", "Articulo_Id"))
            .selected(New TField("SD", "Sugerido", "Detalle_Sugerido"))
            .selected(New TValue(0, "Detalle_Cantidad_Pedida"))
            .selected(New TValue(0, "Detalle_Cantidad_Auditada"))
            .From(New TFrom("Sugerido_Encabezado", "SE", True))
            .From(join11)
            .Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("SE", "Sugerido_Recibe_CEDI"), OperadoresFiltros.En, New TConjunto(_Param.Cedis))
            .Where(New TField("SD", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("SE", "Sugerido_Estado"), OperadoresFiltros.Igual, New TValue("'AP'"))
            .Where(New TField("SE", "Sugerido_Tipo"), OperadoresFiltros.Igual, New TValue(1))
            .Where(New TField("Convert(varchar(10), SE.Sugerido_Fecha_Aplica, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), SE.Sugerido_Fecha_Aplica, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("SD", "Cantidad"), OperadoresFiltros.Igual, New TValue(0))
            .Where(New TField("SD", "Sugerido"), OperadoresFiltros.Mayor, New TValue(0))
        End With

        '_Query

        _Union.AddSql(NP)
        _Union.AddSql(P)
        _Union.AddSql(T)

        With _Query
            ' Shows the CEDI id followed by its name, e.g. 5 and a name read from S2 give "5 "
            ' plus that name.
            .Selected(New TField("", "convert(varchar(60), tmp.CEDI_Id) +' '+ S2.Suc_Nombre", "CEDI"))
            .Selected(New TField("tmp", "Suc_Id", "'ID Sucursal'"))
            .Selected(New TField("S", "Suc_Nombre", "'Sucursal'"))
            .Selected(New TField("tmp", "Pedido_Id", "'Pedido'"))
            .Selected(New TField("tmp", "Articulo_Id", "'ID Artículo'"))
            .Selected(New TField("A", "Articulo_Nombre", "'Artículo Nombre'"))
            ' With a positive suggestion that value is shown; otherwise the ordered quantity is
            ' shown with " *" appended, e.g. sugerido 0 and pedida 12 give "12 *".
            .Selected(New TField("", "Case when tmp.Detalle_Sugerido > 0 then convert(varchar, tmp.Detalle_Sugerido) " &
                                     " else convert(varchar, tmp.Detalle_Cantidad_Pedida)+' *' end ", "'Cantidad Sugerido'"))
            .Selected(New TField("tmp", "Detalle_Cantidad_Pedida", "'Cantidad Pedida'"))
            .Selected(New TField("tmp", "Detalle_Cantidad_Auditada", "'Cantidad Despachada'"))
            ' The base used here and below is the suggestion when positive, else the ordered
            ' quantity; audited minus base, e.g. sugerido 10 and auditada 8 give -2.
            .Selected(New TField("", "tmp.Detalle_Cantidad_Auditada - (Case when tmp.Detalle_Sugerido > 0 then convert(decimal,tmp.Detalle_Sugerido) else convert(decimal,tmp.Detalle_Cantidad_Pedida) end) ", "'Sugerido-Despachada'"))
            ' Base above zero gives auditada divided by base, the *100 and /100 cancelling, e.g.
            ' 8/10 gives 0.8; a zero base gives 0 so no division by zero occurs.
            .Selected(New TField("", "case when" & vbTab & "(Case when tmp.Detalle_Sugerido > 0 then convert(decimal, tmp.Detalle_Sugerido) else convert(decimal,tmp.Detalle_Cantidad_Pedida) end) > 0 " &
                                     " then ((tmp.Detalle_Cantidad_Auditada/(Case when tmp.Detalle_Sugerido > 0 then convert(decimal,tmp.Detalle_Sugerido)" &
                                     " else convert(decimal, tmp.Detalle_Cantidad_Pedida) end))*100)/100 else 0 end", "'%Sugerido-Despachada'"))
            ' For T rows both values are zero, so this column is 0 there.
            .Selected(New TField("", "(tmp.Detalle_Cantidad_Pedida -tmp.Detalle_Cantidad_Auditada)", "'Pedida-Despachada'"))
            ' Same ratio against the ordered quantity, rounded to two places; pedida 0, as in
            ' every T row, yields 0.
            .Selected(New TRound(New TField("", "case when  (tmp.Detalle_Cantidad_Pedida) >0 then ((tmp.Detalle_Cantidad_Auditada/tmp.Detalle_Cantidad_Pedida)*100)/100 else 0 end", ""), 2, "'%Pedida-Despachada'", 0))
            ' Ordered minus base; it is 0 whenever the suggestion is not positive, and for a T row
            ' with sugerido 5 it is -5.
            .Selected(New TField("", "tmp.Detalle_Cantidad_Pedida-(Case when tmp.Detalle_Sugerido > 0 then convert(decimal, tmp.Detalle_Sugerido) else convert(decimal, tmp.Detalle_Cantidad_Pedida) end)", "'Pedida-Sugerido'"))
            .Selected(New TField("DE", "Depto_Nombre", "Departamento"))
            .Selected(New TField("CA", "Casa_Nombre", "Casa"))
            .Selected(New TField("MA", "Marca_Nombre", "Marca"))
            .Selected(New TField("CAT", "Categoria_Nombre", "Categoría"))
            .Selected(New TField("Sub1", "SubCategoria_Nombre", "SubCategoría1"))

            ' The union is read as a derived table named tmp, which is the alias joins 3 to 5
            ' refer to.
            .From(New TFrom(_Union, "tmp"))
            .From(join3)
            .From(join4)
            .From(join5)
            .From(join6)
            .From(join7)
            .From(join8)
            .From(join9)
            .From(join10)

        End With

    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing to _Datos; otherwise the table is named Efectividad before
    ''' GenerarEncabezado copies it.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Efectividad"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub
    ''' <summary>
    ''' Returns a copy of Dt's structure and rows, so later changes to Dt do not reach the table
    ''' stored in _Datos.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Dtx As New DataTable

        Dt.TableName = "Efectividad"

        'Otros Datos
        Dtx = Dt.Copy
        ' The stored copy is named VentaXCategoria, while the source Dt keeps the name
        ' Efectividad.
        Dtx.TableName = "VentaXCategoria"

        Return Dtx
    End Function
End Class
