' Builds a summary of accounting-entry definitions from CON_Asiento_Definicion for one company, a
' set of branches and an inclusive creation-date range, with the branch name and the creating
' user's name added. Generar_Query fills the inherited _Query with columns, three code-to-label
' CASE translations, sources, filters and ordering, taking its bounds from the inherited _Param.
' LlenarDataSet names the resulting DataTable "AsientosResumen" and adds it to the inherited
' _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepInv_AsientoResumen
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub
    Protected Overrides Sub Generar_Query()
        ' Translates the stored account code into a readable label returned under the alias
        ' Cuenta_id. Each AddWhen pairs a code with its label, so a row coded "VEN_GRA" shows
        ' "VENTA GRAVADA". The source column is also passed as the second argument, which the
        ' other two CASE builders leave as Nothing.
        Dim CaseCta As New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Cuenta_id"), New WELVAVEX.AccesoDatos.TField("A", "Asiento_Cuenta_id"), "Cuenta_id")
        With CaseCta
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("COM_DESC_EXE"), New WELVAVEX.AccesoDatos.TValue("COMPRAS DESC. EXENTAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("COM_DESC_GRA"), New WELVAVEX.AccesoDatos.TValue("COMPRAS DESC. GRAVADAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("COM_EXE"), New WELVAVEX.AccesoDatos.TValue("COMPRAS EXENTAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("COM_GRA"), New WELVAVEX.AccesoDatos.TValue("COMPRAS GRAVADAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("IMP_VENTAS"), New WELVAVEX.AccesoDatos.TValue("IMPUESTO DE VENTAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_COSTO"), New WELVAVEX.AccesoDatos.TValue("INVENTARIO COSTO"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_DESP"), New WELVAVEX.AccesoDatos.TValue("INVENTARIO DESPACHADO"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_MOV_ID"), New WELVAVEX.AccesoDatos.TValue("INVENTARIO MOV."))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_PROD"), New WELVAVEX.AccesoDatos.TValue("INVENTARIO PRODUCCION"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_SUC"), New WELVAVEX.AccesoDatos.TValue("INVENTARIO SUCURSAL"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("VEN_DESC_EXE"), New WELVAVEX.AccesoDatos.TValue("VENTAS DESC. EXENTAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("VEN_DESC_GRA"), New WELVAVEX.AccesoDatos.TValue("VENTAS DESC. GRAVADAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("VEN_EFECTIVO"), New WELVAVEX.AccesoDatos.TValue("VENTAS EFECTIVO"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("VEN_EXE"), New WELVAVEX.AccesoDatos.TValue("VENTAS EXENTAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("VEN_TARJETA"), New WELVAVEX.AccesoDatos.TValue("VENTAS TARJETA"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("VEN_GRA"), New WELVAVEX.AccesoDatos.TValue("VENTA GRAVADA"))
        End With

        ' Same translation for the entry type, keeping the column name Asiento_Tipo.
        Dim CaseTipo As New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Tipo"), Nothing, "Asiento_Tipo")
        With CaseTipo
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("COM"), New WELVAVEX.AccesoDatos.TValue("COMPRAS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("FACT_CON"), New WELVAVEX.AccesoDatos.TValue("FACTURAS CONTADO"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("FACT_CRE"), New WELVAVEX.AccesoDatos.TValue("FACTURAS CRÉDITO"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_DESP"), New WELVAVEX.AccesoDatos.TValue("INVENTARIO DESPACHADO"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_MOV"), New WELVAVEX.AccesoDatos.TValue("INV. MOVIMIENTOS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_PROD"), New WELVAVEX.AccesoDatos.TValue("INV. PRODUCCIÓN"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("APART"), New WELVAVEX.AccesoDatos.TValue("APARTADOS"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("INV_COSTO"), New WELVAVEX.AccesoDatos.TValue("INV. COSTO"))
        End With

        ' Turns the debit/credit flag into a label; only the codes "DEB" and "CRE" are given one.
        Dim CaseTipoDB As New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TField("A", "Asiento_DEBCRE"), Nothing, "Asiento_DEBCRE")
        With CaseTipoDB
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("DEB"), New WELVAVEX.AccesoDatos.TValue("DÉBITO"))
            .AddWhen(New WELVAVEX.AccesoDatos.TValue("CRE"), New WELVAVEX.AccesoDatos.TValue("CRÉDITO"))
        End With


        With _Query


            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre"))
            ' The CASE objects supply the Asiento_Tipo, Cuenta_id and Asiento_DEBCRE columns
            ' through their aliases, and the raw codes are not selected separately.
            .Selected(CaseTipo)
            .Selected(CaseCta)
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Asiento_TipoCTa", "Cuenta_Tipo"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Cuenta_Conta", "Cuenta_Numero"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Cuenta_Conta_Nombre", "Cuenta_Nombre"))
            .Selected(CaseTipoDB)
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Usuario_Crea"))
            .Selected(New WELVAVEX.AccesoDatos.TField("U", "Usuario_Nombre", "Usuario_Crea_Nombre"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Fecha_Crea"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Usuario_Modifica"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Fecha_Modifica"))
            ' The three sources are related only by the equality conditions in the Where calls
            ' below.
            .From(New WELVAVEX.AccesoDatos.TFrom("CON_Asiento_Definicion", "A", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "S", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Seg_Usuario", "U", True))

            ' A.Emp_id must equal _Param.Empresa and A.Suc_Id must be one of _Param.Sucursales.
            ' The branch table is held to the same company, so branch rows of other companies
            ' cannot match.
            .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
            .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Sucursales))
            .Where(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
            .Where(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            ' Links each entry to its creating user. An entry whose creator or branch has no
            ' matching row fails these equalities and drops out, rather than appearing with a
            ' blank name.
            .Where(New WELVAVEX.AccesoDatos.TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Asiento_Usuario_Crea"))

            ' Both bounds compare the creation timestamp rendered as YYYYMMDD text, so time of day
            ' is ignored and both ends are inclusive: an entry created in the last minute of the
            ' end day still passes.
            .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Fecha_Crea"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio))
            .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("A", "Asiento_Fecha_Crea"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Fin))

            ' Ordering uses the raw type code and account number, both descending, not the
            ' translated labels.
            .OrdenBy("A", "Asiento_Tipo", TipoOrden.Descendente)
            .OrdenBy("A", "Asiento_Cuenta_Conta", TipoOrden.Descendente)


        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then


            ' A Nothing table is skipped, so _Datos then lacks this table; otherwise it is added
            ' under this name.
            Dt.TableName = "AsientosResumen"
            _Datos.Tables.Add(Dt)

        End If
    End Sub

End Class
