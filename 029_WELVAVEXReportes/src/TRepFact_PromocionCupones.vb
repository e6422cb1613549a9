' Builds the query for a report of invoice promotion coupons, giving each coupon's amount and
' creation date, where and by whom it was issued, and where, when and by whom it was redeemed.
' Generar_Query fills the inherited _Query with joins, selected columns, filters taken from
' _Param, and an ordering. LlenarDataSet adds a copy of a supplied table, named
' "PromocionCupones", to _Datos.
Option Strict On
Option Explicit On
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_PromocionCupones
    Inherits WELVAVEX.Reportes.TReporteBase
    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        ' Redimido column derived from the coupon state: AddWhen maps the state "AC" to 0, and the
        ' constructor also takes the value 1 and the column alias.
        Dim ClRedimido As New TCase(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Estado"), New TValue(1), "Redimido")
        With ClRedimido
            .AddWhen(New TValue("AC"), New TValue(0))

        End With

        ' The branch is matched on Emp_Id and Suc_Id together, and as a left join, so a coupon
        ' with no matching branch still appears, with null branch name.
        Dim RelSucursal As TJoin = New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
        With RelSucursal
            .Where(New TField("FDPPC", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("FDPPC", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
        End With

        ' The zone is reached through alias S rather than FDPPC, so RelSucursal must come before
        ' RelZona in the From calls.
        Dim RelZona As TJoin = New TJoin(TTipoJoin.Left, "Zona", "Z", True)
        With RelZona
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("Z", "Emp_Id"))
            .Where(New TField("S", "Zona_Id"), OperadoresFiltros.Igual, New TField("Z", "Zona_Id"))
        End With


        ' Nivel3 is matched on all four key columns; matching Nivel3_id alone could pair a branch
        ' with a same-numbered level under another Nivel1 or Nivel2.
        Dim RelNivel3 As TJoin = New TJoin(TTipoJoin.Left, "Nivel3", "N3", True)
        With RelNivel3
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("N3", "Emp_Id"))
            .Where(New TField("S", "Nivel1_id"), OperadoresFiltros.Igual, New TField("N3", "Nivel1_id"))
            .Where(New TField("S", "Nivel2_id"), OperadoresFiltros.Igual, New TField("N3", "Nivel2_id"))
            .Where(New TField("S", "Nivel3_id"), OperadoresFiltros.Igual, New TField("N3", "Nivel3_id"))
        End With

        ' The issuing user is the coupon's creating user, matched on Usuario_Id only.
        Dim RelSeg_Usuario As TJoin = New TJoin(TTipoJoin.Left, "Seg_Usuario", "SU", True)
        With RelSeg_Usuario
            .Where(New TField("FDPPC", "Usuario_Id_Creacion"), OperadoresFiltros.Igual, New TField("SU", "Usuario_Id"))
        End With

        ' The redemption joins are left joins like the emission joins above, so every coupon
        ' reaches the report, and one not yet redeemed has empty redemption branch, zone, city
        ' and user.
        Dim RelSucursal_Aux As TJoin = New TJoin(TTipoJoin.Left, "Sucursal", "SAux", True)
        ' The second Sucursal instance uses alias SAux and Suc_Id_Redencion, so emission and
        ' redemption branch names come from separate joins.
        With RelSucursal_Aux
            .Where(New TField("FDPPC", "Emp_Id"), OperadoresFiltros.Igual, New TField("SAux", "Emp_Id"))
            .Where(New TField("FDPPC", "Suc_Id_Redencion"), OperadoresFiltros.Igual, New TField("SAux", "Suc_Id"))
        End With

        Dim RelZona_Aux As TJoin = New TJoin(TTipoJoin.Left, "Zona", "ZAux", True)
        With RelZona_Aux
            .Where(New TField("SAux", "Emp_Id"), OperadoresFiltros.Igual, New TField("ZAux", "Emp_Id"))
            .Where(New TField("SAux", "Zona_Id"), OperadoresFiltros.Igual, New TField("ZAux", "Zona_Id"))
        End With


        Dim RelNivel3_Aux As TJoin = New TJoin(TTipoJoin.Left, "Nivel3", "N3Aux", True)
        With RelNivel3_Aux
            .Where(New TField("SAux", "Emp_Id"), OperadoresFiltros.Igual, New TField("N3Aux", "Emp_Id"))
            .Where(New TField("SAux", "Nivel1_id"), OperadoresFiltros.Igual, New TField("N3Aux", "Nivel1_id"))
            .Where(New TField("SAux", "Nivel2_id"), OperadoresFiltros.Igual, New TField("N3Aux", "Nivel2_id"))
            .Where(New TField("SAux", "Nivel3_id"), OperadoresFiltros.Igual, New TField("N3Aux", "Nivel3_id"))
        End With

        ' The redeeming user is the coupon's last updater, matching the use of the update date as
        ' Fecha_Redencion.
        Dim RelSeg_Usuario_Aux As TJoin = New TJoin(TTipoJoin.Left, "Seg_Usuario", "SUAux", True)
        With RelSeg_Usuario_Aux
            .Where(New TField("FDPPC", "Usuario_Id_Actualizacion"), OperadoresFiltros.Igual, New TField("SUAux", "Usuario_Id"))
        End With


        With _Query
            .Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Id", "Promocion"))
            .Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Numero", "Cupon"))
            .Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Monto", "Valor"))
            .Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Fecha_Creacion", "Fecha_Creacion"))
            .Selected(New TField("FDPPC", "Suc_Id", "Suc_Id_Emision"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre_Emision"))
            .Selected(New TField("Z", "Zona_Nombre", "Zona_Emision"))
            .Selected(New TField("N3", "Nivel3_Nombre", "Ciudad_Emision"))
            .Selected(New TField("SU", "Usuario_Nombre", "Usuario_Emision"))
            .Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Fecha_Actualizacion", "Fecha_Redencion"))
            .Selected(New TField("FDPPC", "Suc_Id_Redencion", "Suc_Id_Redencion"))
            ' Only redemption names get an empty-string default; the emission names above stay
            ' null when their joins find no row.
            .Selected(New TIsNull(New TField("SAux", "Suc_Nombre"), New TValue(""), "Suc_Nombre_Redencion"))
            .Selected(New TIsNull(New TField("ZAux", "Zona_Nombre"), New TValue(""), "Zona_Redencion"))
            .Selected(New TIsNull(New TField("N3Aux", "Nivel3_Nombre"), New TValue(""), "Ciudad_Redencion"))
            .Selected(New TIsNull(New TField("SUAux", "Usuario_Nombre"), New TValue(""), "Usuario_Redencion"))
            .Selected(ClRedimido)


            ' FDPPC drives the query; each join is added after the alias it references.
            .From(New TFrom("Factura_Detalle_Promocion_Patrocinador_Cupon", "FDPPC", True))
            .From(RelSucursal)
            .From(RelZona)
            .From(RelNivel3)
            .From(RelSeg_Usuario)
            .From(RelSucursal_Aux)
            .From(RelZona_Aux)
            .From(RelNivel3_Aux)
            .From(RelSeg_Usuario_Aux)
            .Where(New TField("FDPPC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' The branch filter applies to the issuing branch, so a coupon redeemed at a selected
            ' branch but issued elsewhere is left out.
            .Where(New TField("FDPPC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Fecha_Creacion"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Adding one day and using Menor makes the end date inclusive: a coupon created at
            ' 18:30 on the end day is kept, since the bound is midnight of the following day.
            .Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Fecha_Creacion"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            .Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.En, New TConjunto(_Param.Promociones))
            ' The state "TO" drops the state filter; any other value keeps only coupons whose
            ' state equals it.
            If (Not _Param.Estado = "TO") Then
                .Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            End If

            ' Coupons are grouped by promotion, then listed by coupon number.
            .OrdenBy("FDPPC", "Promocion_Patrocinador_Cupon_Id", TipoOrden.Ascendente)
            .OrdenBy("FDPPC", "Promocion_Patrocinador_Cupon_Numero", TipoOrden.Ascendente)

        End With
    End Sub
    ''' <summary>
    ''' When pDtDatos is Nothing, no table is added to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(pDtDatos As DataTable)
        If Not IsNothing(pDtDatos) Then
            _Datos.Tables.Add(Generar_Encabezado(pDtDatos))
        End If
    End Sub
    ''' <summary>
    ''' Renames the incoming table as well as the copy, so the caller's table keeps the name
    ''' "PromocionCupones"; the copy carries the rows and schema, and that copy is what _Datos
    ''' receives.
    ''' </summary>
    Private Function Generar_Encabezado(pDtDatos As DataTable) As DataTable
        Dim DtEncabezado As New DataTable
        pDtDatos.TableName = "PromocionCupones"
        DtEncabezado = pDtDatos.Copy
        DtEncabezado.TableName = "PromocionCupones"
        Return DtEncabezado
    End Function
End Class
