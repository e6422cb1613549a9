' Builds a report of Regalia records for one company within a date range, optionally limited to
' chosen branches and Casas. Generar_Query assembles the SQL in _Query by joining each header to
' its detail lines, branch, article, Casa and seller, and splits each line's quantity into
' Unidades or Fracciones. LlenarDataSet then receives the table produced by that query, copies it
' under the name "DevolucionesconSaldos" and adds the copy to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports System.Data.SqlClient

Public Class TRegInv_Regalias
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Genera la consulta a ejecutar para llenar el dataset
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        Dim Param As New TParametrosGeneral(_Transaccion.Conexion)
        Param.Load()
        ' Articles with no Articulo_Codigo_Padre (null counts as "") report their absolute
        ' quantity as Unidades. For example, a quantity of -3 gives Unidades 3 and Fracciones 0.
        Dim Unidades As New TCase(New TIsNull(New TField("D", "Articulo_Codigo_Padre"), New TValue("")), New TValue(0), "Unidades")
        Unidades.AddWhen(New TValue(""), New TAbs(New TField("B", "Detalle_Cantidad")))
        ' This column mirrors Unidades. Articles that have a parent code get their absolute
        ' quantity here and 0 in Unidades, so each row fills only one of the two columns.
        Dim Fracciones As New TCase(New TIsNull(New TField("D", "Articulo_Codigo_Padre"), New TValue("")), New TAbs(New TField("B", "Detalle_Cantidad")), "Fracciones")
        Fracciones.AddWhen(New TValue(""), New TValue(0))

        ' All joins are inner, so a header is dropped whenever any of its detail, branch, article,
        ' Casa or seller rows is missing.
        Dim JoinDetalle As New TJoin(TTipoJoin.Inner, "Regalia_Detalle", "B", True)
        With JoinDetalle
            .Where(New TField("A", "Emp_Id"), New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), New TField("B", "Suc_Id"))
            .Where(New TField("A", "Regalia_Id"), New TField("B", "Regalia_Id"))
            .Where(New TField("A", "Caja_Id"), New TField("B", "Caja_Id"))
        End With

        Dim JoinSucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "C", True)
        With JoinSucursal
            .Where(New TField("A", "Emp_Id"), New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), New TField("C", "Suc_Id"))
        End With

        Dim JoinArticulo As New TJoin(TTipoJoin.Inner, "Articulo", "D", True)
        With JoinArticulo
            .Where(New TField("A", "Emp_Id"), New TField("D", "Emp_Id"))
            .Where(New TField("B", "Articulo_Id"), New TField("D", "Articulo_Id"))
        End With

        Dim JoinCasa As New TJoin(TTipoJoin.Inner, "Casa", "E", True)
        With JoinCasa
            .Where(New TField("D", "Emp_Id"), New TField("E", "Emp_Id"))
            .Where(New TField("D", "Casa_Id"), New TField("E", "Casa_Id"))
        End With

        Dim JoinVendedor As New TJoin(TTipoJoin.Inner, "Vendedor", "F", True)
        With JoinVendedor
            .Where(New TField("A", "Emp_Id"), New TField("F", "Emp_Id"))
            .Where(New TField("A", "Vendedor_Id"), New TField("F", "Vendedor_Id"))
        End With

        With _Query
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("C", "Suc_Nombre"))
            .Selected(New TField("D", "Articulo_Id"))
            .Selected(New TField("D", "Articulo_Nombre"))
            ' The date is formatted as dd/MM/yyyy only for display. Sorting uses the raw column,
            ' so rows stay in chronological order.
            .Selected(New TField("", "format(A.Regalia_Fecha,'dd/MM/yyyy')", "Regalia_Fecha"))
            .Selected(New TField("A", "Regalia_Id"))
            .Selected(New TField("F", "Vendedor_Nombre_Completo"))
            .Selected(New TField("E", "Casa_Nombre"))
            .Selected(Unidades)
            .Selected(Fracciones)
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Caja_Id"))
            .From(New TFrom("Regalia_Encabezado", "A", True))
            .From(JoinDetalle)
            .From(JoinSucursal)
            .From(JoinArticulo)
            .From(JoinCasa)
            .From(JoinVendedor)
            .Where(New TField("A", "Emp_Id"), New TValue(_Param.Empresa))

            ' An empty branch list skips the filter, which includes every branch of the company.
            If _Param.Sucursales <> "" Then
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            End If

            ' Both bounds are inclusive and compare yyyyMMdd strings, so Fecha_Inicio and
            ' Fecha_Fin must use that format. For example, "20240131" sorts after "20240105".
            .Where(New TDateTOString(New TField("A", "Regalia_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Regalia_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            If _Param.Casas <> "" Then
                .Where(New TField("D", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
            End If

            .OrdenBy("A", "Regalia_Fecha", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' Cuando devuelve el query llena el dataset con los datos obtenidos del query
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A null table adds nothing to _Datos.
        If Not IsNothing(Dt) Then
            ' The name must be set before copying because Copy carries it over to the table that
            ' gets added.
            Dt.TableName = "DevolucionesconSaldos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub


    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim dtEncabezado As New DataTable("DevolucionesconSaldos")

        ' The table built on the line above is discarded. The returned copy has Dt's schema, rows
        ' and name.
        dtEncabezado = Dt.Copy
        Return dtEncabezado
    End Function


End Class
