' Lists authorized card payments for a report. Generar_Query fills the single _Query with columns
' from sckTarjeta_Autorizada, joined to Sucursal, Tarjeta and Seg_Usuario. It also adds a computed
' closing code and a signed total. Rows are filtered by company, branches, register range, date
' range and authorizing user. LlenarDataSet stores the resulting table in _Datos under a fixed
' name.
Option Explicit On
Option Strict On
Option Infer On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_PagosAutorizador
    Inherits TReporteBase

#Region "Contructores"
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region


    Protected Overrides Sub Generar_Query()

        ' S joins the branch and register numbers as text, and Cierre appends the closing number
        ' to S under the alias Cierre. With "-" as the separator, branch 3, register 2 and closing
        ' 15 read 3-2-15.
        Dim S = New TConcat(
                New TConvertToString(New TField("A", "Suc_Id")),
                New TConvertToString(New TField("A", "Caja_Id")), "-")

        Dim Cierre = New TConcat(S,
                    New TConvertToString(New TField("A", "Cierre_Id")),
                    "Cierre", "-")

        ' Total is A.Total as stored, except when Trans_Id equals "DA", where its sign is flipped.
        ' A DA row with Total 150 is reported as -150.
        Dim Total = New TCase(
                            New TField("A", "Trans_Id"),
                            New TField("A", "Total"),
                            "Total")
        Total.AddWhen(New TValue("DA"),
                      New TExpOperation(New TField("A", "Total"), OperacionExp.Mult,
                      New TValue(-1))
                      )

        With _Query

            .Selected(New TField("A", "Entidad"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre"))

            .Selected(New TField("A", "Caja_Id"))
            .Selected(New TField("A", "Tarjeta_Id"))
            .Selected(New TField("A", "Factura_Id"))

            .Selected(New TField("A", "Fecha"))
            .Selected(New TField("A", "Tarjeta_Id"))
            .Selected(New TField("T", "Tarjeta_Nombre"))
            .Selected(New TField("A", "Autorizacion"))
            .Selected(New TField("A", "Tarjeta"))


            .Selected(Cierre)
            .Selected(Total)


            .Selected(New TField("U", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre"))

            .From(New TFrom("sckTarjeta_Autorizada", "A", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Tarjeta", "T", True))
            .From(New TFrom("Seg_Usuario", "U", True))


            .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))
            ' Only rows whose TipoDoc_id is not 0 are reported.
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.diferente, New TValue(0))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The Valor_Minimo and Valor_Maximo parameters bound the register number here,
            ' inclusive at both ends.
            .Where(New TField("A", "Caja_id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("A", "Caja_id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))
            .Where(New TField("A", "Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' The upper bound is the day after Fecha_Fin with a strict comparison, so the whole
            ' last day is included whatever the time. For example, Fecha_Fin on the 31st keeps
            ' everything before midnight ending that day.
            .Where(New TField("A", "Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            .Where(New TField("A", "Usuario_Autoriza"), OperadoresFiltros.En, New TConjunto(_Param.Cajeros))


            .Where(New TField("S", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.igual, New TField("A", "Suc_id"))

            .Where(New TField("T", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
            .Where(New TField("T", "Tarjeta_id"), OperadoresFiltros.igual, New TField("A", "Tarjeta_id"))

            ' The user is joined on Usuario_Autoriza, so the reported name is that of the
            ' authorizer, the same user filtered against Cajeros.
            .Where(New TField("U", "Usuario_id"), OperadoresFiltros.igual, New TField("A", "Usuario_Autoriza"))

        End With


    End Sub

    ''' <summary>
    ''' Skips a Nothing table; otherwise it is named Fact_PagoAutorizador and added to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Fact_PagoAutorizador"
            _Datos.Tables.Add(Dt)
        End If
    End Sub



End Class
