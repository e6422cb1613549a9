' Reads the card rows of one company and one Monedero from Monedero_Tarjetas, each with its
' holder's name and phone and its card amounts. Generar_Query fills the inherited _Query, and
' LlenarDataSet adds a copy of a DataTable that is not Nothing, named Mon_Tarjeta_Plan, to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepMon_Tarjeta_Plan
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' Inner join: a card whose company and client id match no Cliente row is left out of the
        ' result.
        Dim _Join As New TJoin(TTipoJoin.Inner, "Cliente", "B", True)
        _Join.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        _Join.Where(New TField("A", "MonederoTarj_Cliente_Id"), OperadoresFiltros.Igual, New TField("B", "Cliente_Id"))

        With _Query
            .Selected(New TField("A", "MonederoTarj_Id"))
            .Selected(New TField("A", "MonederoTarj_Cliente_Id"))
            .Selected(New TField("B", "Cliente_Nombre"))
            .Selected(New TField("B", "Cliente_Telefono"))

            .Selected(New TField("A", "MonederoTarj_Ingreso"))
            .Selected(New TField("A", "MonederoTarj_Activacion"))
            .Selected(New TField("A", "MonederoTarj_Acumulado"))
            .Selected(New TField("A", "MonederoTarj_Cancelado"))
            .Selected(New TField("A", "MonederoTarj_Saldo"))


            .From(New TFrom("Monedero_Tarjetas", "A", True))
            .From(_Join)
            ' No OrdenBy is added, so this query sets no row order.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Monedero_id"), OperadoresFiltros.Igual, New TValue(_Param.Monedero))

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim _Dt As New DataTable
        ' The name goes on Dt so that Copy carries it, and it is set again on the copy itself.
        Dt.TableName = "Mon_Tarjeta_Plan"
        _Dt = Dt.Copy
        _Dt.TableName = "Mon_Tarjeta_Plan"
        Return _Dt
    End Function


End Class
