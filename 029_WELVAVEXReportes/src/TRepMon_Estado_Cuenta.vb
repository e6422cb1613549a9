' Lists every movement of one card for one calendar month, along with the card's activation,
' balance and owning client. Generar_Query derives the month's bounds from _Param.Periodo, links
' movements to the card by filters and to the client by an inner join, then builds the query on
' _Query. LlenarDataSet adds a copy of a received table, named Mon_Estado_Cuenta, to _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepMon_Estado_Cuenta
    Inherits TReporteBase

    Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' Periodo is read as YYYYMM: the first four characters are the year and the next two the
        ' month, giving "YYYY/MM/01". If it is shorter than six characters, Substring throws.
        Dim Fecha_ini As Date = CDate(_Param.Periodo.Substring(0, 4) & "/" & _Param.Periodo.Substring(4, 2) & "/01")
        ' This is the first day of the next month and the exclusive upper bound. December rolls
        ' over into January of the following year.
        Dim Fecha_fin As Date = DateAdd(DateInterval.Month, 1, Fecha_ini)

        ' The client comes from the card row's MonederoTarj_Cliente_Id. Under the inner join, a
        ' card with no matching client produces no rows.
        Dim Join As TJoin = New TJoin(TTipoJoin.Inner, "Cliente", "C", True)
        Join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Join.Where(New TField("B", "MonederoTarj_Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))

        With _Query

            .Selected(New TField("A", "MonederoTarj_Id"))
            .Selected(New TField("B", "MonederoTarj_Activacion"))
            .Selected(New TField("B", "MonederoTarj_Saldo"))
            .Selected(New TField("C", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "TipoDoc_id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(New TField("A", "Factura_Id"))
            .Selected(New TField("A", "Mov_Fecha"))
            .Selected(New TField("A", "Mov_Acumula"))
            .Selected(New TField("A", "Mov_Inicial"))
            .Selected(New TField("A", "Mov_Cancela"))
            .Selected(New TField("A", "Mov_Final"))

            .From(New TFrom("Monedero_Tarjetas_Mov", "A", True))
            .From(New TFrom("Monedero_Tarjetas", "B", True))
            .From(Join)

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Param.Tarjeta))

            ' The bounds are put into the SQL as Convert(Datetime,'yyyyMMdd',112) text.
            ' Greater-or-equal on the first day and strictly-less on the next month's first day
            ' cover every time in the month.
            .Where(New TField("A", "Mov_Fecha"), OperadoresFiltros.MayorOIgual, New TField("Convert(Datetime,'" & Fecha_ini.ToString("yyyyMMdd") & "',112)"))
            .Where(New TField("A", "Mov_Fecha"), OperadoresFiltros.Menor, New TField("Convert(Datetime,'" & Fecha_fin.ToString("yyyyMMdd") & "',112)"))

            ' This joins each movement to its card by company and card id.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TField("A", "MonederoTarj_Id"))

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A Nothing table adds nothing to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As System.Data.DataTable
        Dim Tabla As New Data.DataTable
        ' Renaming Dt before Copy gives the copy the same name. Setting it again on Tabla keeps
        ' that name even if the earlier line changes.
        Dt.TableName = "Mon_Estado_Cuenta"

        Tabla = Dt.Copy
        Tabla.TableName = "Mon_Estado_Cuenta"

        Return Tabla
    End Function


End Class
