Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos

Public Class TRepInv_MovimientosPendientes : Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        With _Query

            ' Tipo_Suma_Inventario 1 is shown as EN (in) and 0 as SA (out), so the report shows
            ' direction instead of the raw flag.
            Dim ListaTipos As New TCase(New TField("T", "Tipo_Suma_Inventario"), Nothing, "Tipo")
            ListaTipos.AddWhen(New TValue(1), New TValue("EN"))
            ListaTipos.AddWhen(New TValue(0), New TValue("SA"))
            .Selected(ListaTipos)

            .Selected(New TField("E", "Mov_ID", "Mov_ID"))
            .Selected(New TField("EM", "Emp_ID", "Emp_ID"))
            .Selected(New TField("EM", "Emp_Nombre", "Emp_Nombre"))
            .Selected(New TField("E", "Suc_ID", "Suc_ID"))
            .Selected(New TField("E", "Suc_Destino", "Suc_Destino"))

            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("SD", "Suc_Nombre", "Suc_Nombre_Destino"))
            .Selected(New TField("E", "Mov_Precio_Total", "Mov_Precio_Total"))
            .Selected(New TField("E", "Mov_Estado", "Mov_Estado"))
            .Selected(New TField("E", "Mov_Fecha", "Mov_Fecha"))
            .Selected(New TField("E", "Mov_Fecha_Recibido", "Mov_Fecha_Recibido"))
            .Selected(New TField("E", "Mov_Fecha_Aplicado", "Mov_Fecha_Aplicado"))
            .Selected(New TField("E", "Mov_Fecha_Anulado", "Mov_Fecha_Anulado"))
            .Selected(New TField("E", "Mov_Comentario", "Mov_Comentario"))

            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            ' Sucursal is joined twice: S is the origin branch and SD is the destination branch.
            .From(New TFrom("Sucursal", "SD", True))
            .From(New TFrom("Tipo_Mov_Inventario", "T", True))
            .From(New TFrom("Mov_Inventario_Encabezado", "E", True))

            .Where(New TField("EM", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' The branch list filters only the origin branch; a destination outside the list still
            ' appears.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("EM", "Emp_ID"))
            .Where(New TField("SD", "Emp_Id"), OperadoresFiltros.Igual, New TField("EM", "Emp_ID"))
            ' Only transfer movement types are kept.
            .Where(New TField("T", "Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Traslado))
            .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
            .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
            .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            ' Every join also matches Emp_ID, because branch and type IDs are only unique within a
            ' company; without it, rows would repeat across companies.
            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("E", "Emp_ID"), OperadoresFiltros.Igual, New TField("SD", "Emp_ID"))
            .Where(New TField("E", "Suc_Destino"), OperadoresFiltros.Igual, New TField("SD", "Suc_ID"))
            .Where(New TField("T", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.Igual, New TField("E", "Tipo_ID"))
            ' Rows are grouped by origin branch name, then by movement.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("E", "Mov_ID", TipoOrden.Ascendente)
            .OrdenBy("E", "Mov_Fecha_Aplicado", TipoOrden.Ascendente)
        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' A missing table adds nothing to the data set.
        If Not IsNothing(Dt) Then
            Dt.TableName = "MovimientosPendientes"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim tabla As New DataTable("MovimientosPendientes")
        ' A copy is added because Tables.Add throws if the table already belongs to another
        ' DataSet.
        tabla = Dt.Copy()
        ' Titulo is added empty for the report's title.
        tabla.Columns.Add("Titulo")
        Return tabla
    End Function
End Class
