' Builds a sales cut report of invoices and tickets for one company. Two sub-queries with the same
' columns read the invoice and ticket headers and are put into the inherited _Union, which becomes
' the derived table TE of the final _Query. The final query joins TE to cash register, branch,
' sub-document type and company, left-joins credit notes, and groups so each document appears with
' its summed total, a readable state and any credit note series and number. LlenarDataSet then
' adds a copy of the result named "CorteVentas" to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient


Public Class TRepBitacora_Transacciones
    Inherits TReporteBase


    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        Dim QuAnulado As New TQuery(_Transaccion.Conexion)
        Dim QuFacturado As New TQuery(_Transaccion.Conexion)
        Dim QuFacturadoTicket As New TQuery(_Transaccion.Conexion)
        Dim Union As New TQuery(_Transaccion.Conexion)
        Dim Union2 As New TQuery(_Transaccion.Conexion)
        Dim Union4 As New TQuery(_Transaccion.Conexion)
        Dim Union5 As New TQuery(_Transaccion.Conexion)

        '___________________Join Comunes___________________

        Dim JnCaja As New TJoin(TTipoJoin.Inner, "Caja", "C", True)
        ' Caja, Sucursal, Subdocumento_Tipo_Consecutivo and Empresa are inner joins, so a document
        ' without a matching row in any one of them drops out of the report.
        With JnCaja
            .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))
        End With
        Dim JnSucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
        With JnSucursal
            .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
        End With
        Dim JnSubDocumento_Tipo_Consecutivo As New TJoin(TTipoJoin.Inner, "Subdocumento_Tipo_Consecutivo", "SD", True)
        With JnSubDocumento_Tipo_Consecutivo
            .Where(New TField("TE", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TField("SD", "SubDoc_Tipo_Consecutivo"))
        End With
        Dim JnEmpresa As New TJoin(TTipoJoin.Inner, "Empresa", "E", True)
        With JnEmpresa
            .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
        End With

        ' A left join keeps documents that have no credit note. A document referenced by several
        ' credit notes yields one row per distinct note series and number, because both are
        ' grouped below.
        Dim JnNotaCredito As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "FD", True)
        With JnNotaCredito
            ' A credit note matches its document only when company, branch, register, type, id and
            ' number all agree.
            .Where(New TField("FD", "Emp_Id"), OperadoresFiltros.Igual, New TField("TE", "Emp_Id"))
            .Where(New TField("FD", "Suc_Factura"), OperadoresFiltros.Igual, New TField("TE", "Suc_Id"))
            .Where(New TField("FD", "Caja_Factura"), OperadoresFiltros.Igual, New TField("TE", "Caja_Id"))
            .Where(New TField("FD", "TipoDoc_Factura"), OperadoresFiltros.Igual, New TField("TE", "TipoDoc_id"))
            .Where(New TField("FD", "Factura_Id"), OperadoresFiltros.Igual, New TField("TE", "Factura_Id"))
            .Where(New TField("FD", "Factura_Numero"), OperadoresFiltros.Igual, New TField("TE", "Factura_Numero"))
        End With

        '___________________Documentos Facturados________________

        With QuFacturado
            ' This column list must keep the same order and count as the ticket query, because the
            ' union lines up columns by position.
            .Selected(New TField("", "Emp_Id"))
            .Selected(New TField("", "TipoDoc_id"))
            .Selected(New TField("", "Suc_Id"))
            .Selected(New TField("", "Caja_Id"))
            .Selected(New TField("", "Factura_Id"))
            .Selected(New TField("", "Serie_Id"))
            .Selected(New TField("", "Resolucion_Id"))
            .Selected(New TField("", "Factura_Fecha"))
            .Selected(New TField("", "Factura_Numero"))
            .Selected(New TField("", "SubDoc_Tipo_Consecutivo"))
            .Selected(New TField("", "Factura_Estado"))
            .Selected(New TField("", "Factura_Total"))

            .From(New TFrom("Factura_Encabezado", True))
            .Where(New TField("", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("", "SubDoc_id"), OperadoresFiltros.En, New TConjunto(_Param.SubDocumentos))
            ' The upper bound is one day after Fecha_Fin with a strict less-than. So when
            ' Fecha_Fin has no time part, documents at any time on the end day are kept and none
            ' from the next day.
            .Where(New TField("", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

        End With


        '___________________Documentos Facturados Tickets_______

        With QuFacturadoTicket
            ' Same columns and filters as the invoice query, read from the ticket headers instead.
            .Selected(New TField("", "Emp_Id"))
            .Selected(New TField("", "TipoDoc_id"))
            .Selected(New TField("", "Suc_Id"))
            .Selected(New TField("", "Caja_Id"))
            .Selected(New TField("", "Factura_Id"))
            .Selected(New TField("", "Serie_Id"))
            .Selected(New TField("", "Resolucion_Id"))
            .Selected(New TField("", "Factura_Fecha"))
            .Selected(New TField("", "Factura_Numero"))
            .Selected(New TField("", "SubDoc_Tipo_Consecutivo"))
            .Selected(New TField("", "Factura_Estado"))
            .Selected(New TField("", "Factura_Total"))

            .From(New TFrom("Ticket_Encabezado", True))
            .Where(New TField("", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("", "SubDoc_id"), OperadoresFiltros.En, New TConjunto(_Param.SubDocumentos))
            .Where(New TField("", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

        End With


        '___________________Documentos Facturados Union_________

        _Union.AddSql(QuFacturado)
        _Union.AddSql(QuFacturadoTicket)

        'Final: Creacion Reporte

        With _Query
            ' Aliases written in single quotes let the column headings contain spaces.
            .Selected(New TField("TE", "Suc_Id", "'ID Sucursal'"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal"))
            .Selected(New TField("TE", "Caja_Id", "'ID Caja'"))
            .Selected(New TField("C", "Caja_Nombre", "Caja"))
            .Selected(New TField("TE", "Resolucion_Id", "Resolución"))
            .Selected(New TField("TE", "Factura_Id", "Consecutivo"))
            ' A document without a series shows "Sin definir" instead of null.
            .Selected(New TField("", "isNull( TE.Serie_Id,'Sin definir')", "Serie"))
            .Selected(New TField("TE", "Factura_Numero", "Número"))
            .Selected(New TField("TE", "Factura_Fecha", "Fecha"))
            .Selected(New TField("SD", "SubDoc_Tipo_Nombre", "Tipo"))

            ' This is the only aggregate, so every other selected column or expression has to
            ' appear in the GroupBy list below.
            .Selected(New TField("", "Sum(TE.Factura_Total)", "Monto"))
            ' The alias Estado is written inside the expression text. Codes DT and DP both read as
            ' affected by a credit note. Any code not listed yields null, since the CASE has no
            ' ELSE.
            .Selected(New TField("", "case TE.Factura_Estado when 'FA' then 'Emitido' when 'DT' then 'Afectada por NC' when 'DP' then 'Afectada por NC' when 'AN' then 'ANULADO' when '' then 'Sin definir' end  Estado"))
            ' Documents without a credit note get empty strings here instead of nulls.
            .Selected(New TField("", "isNull( FD.Serie_Id,'')", "'NC Serie'"))
            .Selected(New TField("", "isNull(  CAST ( FD.Devolucion_Numero as Varchar),'')", "'NC Número'"))

            .From(New TFrom(_Union, "TE"))

            .From(JnNotaCredito)
            .From(JnCaja)
            .From(JnSucursal)
            .From(JnSubDocumento_Tipo_Consecutivo)
            .From(JnEmpresa)

            ' The two credit note expressions are repeated word for word because SQL groups by the
            ' expression, not by its alias. Leaving any selected column out of this list would
            ' make the query fail.
            .GroupBy("TE", "Emp_Id")
            .GroupBy("TE", "Suc_Id")
            .GroupBy("S", "Suc_Nombre")
            .GroupBy("TE", "Caja_Id")
            .GroupBy("C", "Caja_Nombre")
            .GroupBy("TE", "Serie_Id")
            .GroupBy("TE", "Resolucion_Id")
            .GroupBy("TE", "Factura_Fecha")
            .GroupBy("TE", "Factura_Id")
            .GroupBy("TE", "Factura_Numero")
            .GroupBy("TE", "Factura_Estado")
            .GroupBy("SD", "SubDoc_Tipo_Nombre")
            .GroupBy("E", "Emp_Cedula")
            .GroupBy("", "isNull( FD.Serie_Id,'')")
            .GroupBy("", "isNull(  CAST ( FD.Devolucion_Numero as Varchar),'')")
        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)

        ' A Nothing table adds nothing to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable

        Dim Dt_Encabezado As New DataTable("CorteVentas")
        ' Dt is renamed before copying because Copy carries the name over. The table added is
        ' therefore "CorteVentas", and the DataTable created on the line above is replaced by the
        ' copy.
        Dt.TableName = "CorteVentas"
        Dt_Encabezado = Dt.Copy()

        Return Dt_Encabezado
    End Function

End Class
