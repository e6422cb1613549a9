' Builds a detailed withdrawal report from two query levels. The inner query Q1 links branch, cash
' register, user, withdrawal and closing rows and sums the withdrawal amounts. Only closings in
' state CLOSE are used. The outer query left-joins deposit detail and deposit header rows to Q1,
' so that each withdrawal shows its deposit id and control number. This class overrides only
' Generar_Query and LlenarDataSet, and the rows end up in _Datos as table CIERRES_DET, ordered by
' branch name, register, user, closing and withdrawal.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_CierreXRetiroCajero_Detallado
    Inherits TReporteBase

#Region " Declaraciones "

    Private _TQueryDetalle As New TQuery(_Transaccion.Conexion)
    Private _Tipo As Integer

#End Region

#Region "Constructores"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Querys"

    Protected Overrides Sub Generar_Query()

        ' The five tables in From below are linked only by the Where equalities, so every key
        ' condition is needed; removing one pairs rows across registers or closings and inflates
        ' the sums.
        Dim _QSub As New TQuery(_Transaccion.Conexion)
        With _QSub

            .Selected(New TField("S", "Emp_Id", "Emp_Id"))
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("C", "Caja_Id", "Caja_Id"))
            .Selected(New TField("C", "Caja_Nombre", "Caja_Nombre"))
            .Selected(New TField("U", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("R", "Cierre_Id", "Cierre_Id"))
            .Selected(New TField("R", "Retiro_id", "Retiro_id"))
            .Selected(New TField("R", "Retiro_Fecha", "Retiro_Fecha"))
            .Selected(New TField("CI", "Cierre_Fecha_Cierre", "Cierre_Fecha_Cierre"))

            ' Each TSum keeps the source column name as its alias, so the outer query can read
            ' Q1.Retiro_Efectivo and the others under their original names.
            .Selected(New TSum(New TField("R", "Retiro_Efectivo"), "Retiro_Efectivo"))

            .Selected(New TSum(New TField("R", "Retiro_MonedaExt"), "Retiro_MonedaExt"))
            .Selected(New TSum(New TField("R", "Retiro_Cheque"), "Retiro_Cheque"))
            .Selected(New TSum(New TField("R", "Retiro_Tarjeta"), "Retiro_Tarjeta"))
            .Selected(New TSum(New TField("R", "Retiro_Monedero"), "Retiro_Monedero"))
            .Selected(New TSum(New TField("R", "Retiro_Cupon"), "Retiro_Cupon"))
            .Selected(New TSum(New TField("R", "Retiro_NotaCredito"), "Retiro_NotaCredito"))
            .Selected(New TSum(New TField("R", "Retiro_FondoCaja"), "Retiro_FondoCaja"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Seg_Usuario", "U", True))
            .From(New TFrom("Caja_Cierre_Retiro", "R", True))
            .From(New TFrom("Caja_Cierre", "CI", True))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' Retiro_Fecha is compared as a YYYYMMDD string. The upper bound is Fecha_Fin plus one
            ' day with a strict Menor, so for an end day D the limit is D+1 exclusive and
            ' withdrawals made on D are included.
            .Where(New TDateTOString(New TField("R", "Retiro_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("R", "Retiro_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

            ' The register is tied to the branch by company and branch. The withdrawal is tied to
            ' the user only through Usuario_Id.
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("R", "Usuario_Id"), OperadoresFiltros.Igual, New TField("U", "Usuario_Id"))

            .Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("R", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("R", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))

            ' All four closing keys must match the withdrawal, and only CLOSE closings pass, so
            ' withdrawals of closings in any other state are left out.
            .Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TField("R", "Emp_Id"))
            .Where(New TField("CI", "Suc_Id"), OperadoresFiltros.Igual, New TField("R", "Suc_Id"))
            .Where(New TField("CI", "Caja_Id"), OperadoresFiltros.Igual, New TField("R", "Caja_Id"))
            .Where(New TField("CI", "Cierre_Id"), OperadoresFiltros.Igual, New TField("R", "Cierre_Id"))
            .Where(New TField("CI", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))

        End With

        'Agrego el detalle
        Dim _JoinE As New TJoin(TTipoJoin.Left, "Deposito_Detalle", "D", True)
        With _JoinE
            ' The left join keeps every Q1 row even when it has no deposit. The match uses all
            ' five withdrawal keys, so a withdrawal with several detail rows appears once per
            ' detail row.
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("Q1", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("Q1", "Suc_Id"))
            .Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("Q1", "Caja_Id"))
            .Where(New TField("D", "Cierre_Id"), OperadoresFiltros.Igual, New TField("Q1", "Cierre_Id"))
            .Where(New TField("D", "Retiro_Id"), OperadoresFiltros.Igual, New TField("Q1", "Retiro_Id"))

        End With

        'Agrego el encabezado
        Dim _JoinD As New TJoin(TTipoJoin.Left, "Deposito_Encabezado", "E", True)
        With _JoinD
            ' The header is matched to D, not to Q1. When D found no row its keys are null and E
            ' finds none either.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            .Where(New TField("E", "Deposito_Id"), OperadoresFiltros.Igual, New TField("D", "Deposito_Id"))
        End With

        ' Missing deposits become an empty control number and id 0. For example, a withdrawal with
        ' no detail row shows Deposito_Id 0 and Deposito_NumeroControl "".
        Dim NumeroControl As New TIsNull(New TField("E", "Deposito_NumeroControl"), New TValue(""), "Deposito_NumeroControl")
        Dim IdDeposito As New TIsNull(New TField("D", "Deposito_Id"), New TValue(0), "Deposito_Id")

        With _Query

            .Selected(NumeroControl)
            .Selected(IdDeposito)

            ' Q1.Emp_Id is used by the joins but is not returned in the outer select.
            .Selected(New TField("Q1", "Cierre_Id"))
            .Selected(New TField("Q1", "Cierre_Fecha_Cierre"))
            .Selected(New TField("Q1", "Suc_Id"))
            .Selected(New TField("Q1", "Suc_Nombre"))
            .Selected(New TField("Q1", "Caja_Id"))
            .Selected(New TField("Q1", "Caja_Nombre"))
            .Selected(New TField("Q1", "Usuario_Id"))
            .Selected(New TField("Q1", "Usuario_Nombre"))
            .Selected(New TField("Q1", "Retiro_id"))
            .Selected(New TField("Q1", "Retiro_Fecha"))
            .Selected(New TField("Q1", "Retiro_Efectivo"))
            .Selected(New TField("Q1", "Retiro_MonedaExt"))
            .Selected(New TField("Q1", "Retiro_Cheque"))
            .Selected(New TField("Q1", "Retiro_Tarjeta"))
            .Selected(New TField("Q1", "Retiro_Monedero"))
            .Selected(New TField("Q1", "Retiro_Cupon"))
            .Selected(New TField("Q1", "Retiro_NotaCredito"))
            .Selected(New TField("Q1", "Retiro_FondoCaja"))

            .From(New TFrom(_QSub, "Q1"))

            ' The detail join must come before the header join, because the header's conditions
            ' refer to alias D.
            .From(_JoinE)
            .From(_JoinD)

            .OrdenBy("Q1", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("Q1", "Caja_Id", TipoOrden.Ascendente)
            .OrdenBy("Q1", "Usuario_Id", TipoOrden.Ascendente)
            .OrdenBy("Q1", "Cierre_Id", TipoOrden.Ascendente)
            .OrdenBy("Q1", "Retiro_Id", TipoOrden.Ascendente)

        End With
    End Sub
#End Region

#Region " LlenarDataSet "
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            ' A Nothing table adds nothing to _Datos.
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
#End Region

#Region " Funciones Privadas "

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DTReporte As New DataTable("CIERRES_DET")

        ' The copy carries this name, so the report table is CIERRES_DET.
        Dt.TableName = "CIERRES_DET"

        DTReporte = Dt.Copy

        Return DTReporte

    End Function
#End Region

End Class
