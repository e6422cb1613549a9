' Builds two reports over electronic-invoice data for both tickets and invoices. In each class,
' Generar_Query builds one query over Ticket_Encabezado and one over Factura_Encabezado. The two
' queries have the same columns, joins and filters, and both are registered in _Union with the
' ticket query first. LlenarDataSet then receives the resulting table. The alerts report rewrites
' each row from the stored provider response before adding it, and the contingency report adds the
' table as it comes.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros


''' <summary>
''' Alerts report: lists electronic documents with the alert texts pulled from each document's
''' stored response.
''' </summary>
Public Class TRepFact_FactElectAlertas
    Inherits TReporteBase
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "Alertas")
    End Sub

    ''' <summary>
    ''' The same join objects are passed to both queries, so a change to any join affects the ticket
    ''' and invoice halves alike.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        Dim Q_Fact As New TQuery(_Transaccion.Conexion)
        Dim Q_TK As New TQuery(_Transaccion.Conexion)

        ' The header table is aliased B and the electronic record A. The outer WHERE later tests
        ' A's columns, and a NULL A fails those tests, so only headers that have a matching
        ' electronic record remain.
        Dim J_Fan As New TJoin(TTipoJoin.Left, "Factura_Electronica", "A", True)
        J_Fan.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        J_Fan.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        J_Fan.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
        J_Fan.Where(New TField("A", "SubDoc_id"), OperadoresFiltros.Igual, New TField("B", "SubDoc_id"))
        J_Fan.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
        J_Fan.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))

        ' Branch and subdocument are joined on A's keys, not B's, so their names come from the
        ' electronic record.
        Dim J_Suc As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
        J_Suc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
        J_Suc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

        Dim J_Doc As New TJoin(TTipoJoin.Left, "Subdocumento", "SD", True)
        J_Doc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("SD", "Emp_Id"))
        J_Doc.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("SD", "Doc_Id"))
        J_Doc.Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.Igual, New TField("SD", "SubDoc_Id"))

        ' This join refers to alias SD, so it must be added after J_Doc.
        Dim J_Doc_Tipo_nombre As New TJoin(TTipoJoin.Left, "Subdocumento_Tipo_Consecutivo", "SDC", True)
        J_Doc_Tipo_nombre.Where(New TField("SD", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TField("SDC", "SubDoc_Tipo_Consecutivo"))

        With Q_TK
            .Selected(New TField("CAST(S.Suc_Id AS VARCHAR(5)) + ' - ' + S.Suc_Nombre Sucursal"))
            ' SQL Server style 105 gives dd-mm-yyyy and style 108 gives hh:mi:ss, so a timestamp
            ' of 7 March 2024 14:05:09 shows as 07-03-2024 and 14:05:09.
            .Selected(New TField("CONVERT(VARCHAR(10), A.Factura_Fecha, 105) [Fecha Factura]"))
            .Selected(New TField("convert(varchar,A.Factura_Fecha,108)  [Hora Factura]"))
            .Selected(New TField("SDC", "SubDoc_Tipo_Nombre", "[Sub Documento]"))
            .Selected(New TField("A", "Caja_id", "[Caja No]"))
            .Selected(New TField("B", "Factura_Id", "Correlativo"))
            .Selected(New TField("B", "Factura_Numero", "[Número DTE]"))
            .Selected(New TField("B", "Resolucion_id", "[Autorización]"))
            .Selected(New TField("B", "Factura_Numero_CAI", "Documento"))
            ' The raw response is selected only so GenerarEncabezado can parse it, and it is
            ' removed before the table is returned.
            .Selected(New TField("A", "Factura_Respuesta_Infile", "Factura_Respuesta_Infile"))
            ' These blank columns are placeholders that GenerarEncabezado fills row by row.
            .Selected(New TValue(" ", "[Alertas Infile]"))
            .Selected(New TValue(" ", "[Alertas SAT]"))
            .Selected(New TValue(" ", "[Información Adicional]"))

            .From(New TFrom("Ticket_Encabezado", "B", True))
            .From(J_Fan)
            .From(J_Suc)
            .From(J_Doc)
            .From(J_Doc_Tipo_nombre)

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Documentos))
            .Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.En, New TConjunto(_Param.SubDocumentos))
            ' The end bound is Fecha_Fin plus one day with a strict less-than. If Fecha_Fin is a
            ' midnight date D, a document at 23:59 on D still passes, but one at 00:00 on D+1 does
            ' not.
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        With Q_Fact
            .Selected(New TField("CAST(S.Suc_Id AS VARCHAR(5)) + ' - ' + S.Suc_Nombre Sucursal"))
            .Selected(New TField("CONVERT(VARCHAR(10), A.Factura_Fecha, 105) [Fecha Factura]"))
            .Selected(New TField("convert(varchar,A.Factura_Fecha,108)  [Hora Factura]"))
            .Selected(New TField("SDC", "SubDoc_Tipo_Nombre", "[Sub Documento]"))
            .Selected(New TField("A", "Caja_id", "[Caja No]"))
            .Selected(New TField("B", "Factura_Id", "Correlativo"))
            .Selected(New TField("B", "Factura_Numero", "[Número DTE]"))
            .Selected(New TField("B", "Resolucion_id", "[Autorización]"))
            .Selected(New TField("B", "Factura_Numero_CAI", "Documento"))
            .Selected(New TField("A", "Factura_Respuesta_Infile", "Factura_Respuesta_Infile"))
            .Selected(New TValue(" ", "[Alertas Infile]"))
            .Selected(New TValue(" ", "[Alertas SAT]"))
            .Selected(New TValue(" ", "[Información Adicional]"))

            .From(New TFrom("Factura_Encabezado", "B", True))
            .From(J_Fan)
            .From(J_Suc)
            .From(J_Doc)
            .From(J_Doc_Tipo_nombre)

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Documentos))
            .Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.En, New TConjunto(_Param.SubDocumentos))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            ' The sort is set on the invoice query only, and it refers to output aliases rather
            ' than table columns.
            .OrdenBy("", "Sucursal", TipoOrden.Ascendente)
            .OrdenBy("", "[Fecha Factura]", TipoOrden.Ascendente)
            .OrdenBy("", "[Hora Factura]", TipoOrden.Ascendente)
        End With

        ' Ticket query first, invoice query second; both select the same column list in the same
        ' order.
        _Union.AddSql(Q_TK)
        _Union.AddSql(Q_Fact)

    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing to _Datos. Otherwise the rewritten copy is added.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy named "Alertas" in which each row's placeholder columns are filled from
    ''' Factura_Respuesta_Infile, with that raw column dropped.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Dt As New DataTable("Alertas")
        ' The name is set before Copy so that the copy carries it. The table created on the line
        ' above is replaced by the copy.
        Dt.TableName = "Alertas"
        _Dt = Dt.Copy

        Dim Res_infile As String
        Dim _Str() As String

        Dim Alerta_Infile, Alerta_SAT As String
        Dim Tiene_Alertas_Infile As Boolean = False
        Dim Tiene_Alertas_SAT As Boolean = False

        Dim jo As JObject

        For Each Dr As DataRow In _Dt.Rows

            ' Every row needs a response: DBNull makes CStr throw, and a response with fewer than
            ' 14 comma-separated pieces makes the index reads below throw.
            Res_infile = CStr(Dr("Factura_Respuesta_Infile"))
            ' Fields are read by position after a plain comma split, not by JSON key. Piece 6 is
            ' read as the Infile flag, piece 9 as the SAT flag and piece 13 as the additional
            ' information.
            _Str = Res_infile.Split(","c)
            ' Quotes are stripped first, so a piece such as "alertas_infile":true becomes
            ' alertas_infile:true. Removing the prefix below then leaves true.
            Alerta_Infile = _Str(6).Replace("""", "")
            Alerta_SAT = _Str(13).Replace("""", "")
            Tiene_Alertas_Infile = False
            Tiene_Alertas_SAT = False
            ' Only the text up to the next comma reaches the column, because the piece ends at
            ' that comma.
            Alerta_SAT = Alerta_SAT.Replace("informacion_adicional:", "")

            Dr("Información Adicional") = Alerta_SAT
            ' The same response is also parsed as JSON to read the description arrays, so it must
            ' be valid JSON.
            jo = JObject.Parse(Res_infile)

            ' The comparison is exact after lowercasing, so TRUE matches but a value with a space
            ' after the colon does not.
            If (Alerta_Infile.Replace("alertas_infile:", "").ToLower = "true") Then
                ' Each element overwrites the cell, so the column ends holding only the last
                ' element's text. The key must exist whenever the flag is true.
                For Each elem As JToken In jo("descripcion_alertas_infile").ToList()
                    Dr("Alertas Infile") = elem.ToString()
                Next
            End If

            ' Alerta_Infile is reused here to hold the SAT flag piece.
            Alerta_Infile = _Str(9).Replace("""", "")
            If (Alerta_Infile.Replace("alertas_sat:", "").ToLower = "true") Then
                For Each elem As JToken In jo("descripcion_alertas_sat").ToList()
                    Dr("Alertas SAT") = elem.ToString()
                Next
            End If


        Next

        ' The raw response column is dropped only after every row has been processed, since the
        ' loop reads it.
        _Dt.Columns.Remove("Factura_Respuesta_Infile")
        Return _Dt
    End Function

End Class

''' <summary>
''' Contingency report: lists tickets and invoices with any matching contingency-history entry and a
''' short document-type code.
''' </summary>
Public Class TRep_Fact_Contingencias
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "Alertas")

    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        Dim Q_Fact As New TQuery(_Transaccion.Conexion)
        Dim Q_TK As New TQuery(_Transaccion.Conexion)

        ' Maps the contingency row's TipoDoc_Id to a code, for example 5 gives NCRE. The "NA"
        ' passed to the constructor is used for the other values, including rows where the left
        ' join found no history and the column is NULL.
        Dim TC As New TCase(New TField("B", "Tipodoc_Id"), New TValue("NA"), "Tipo_DTE")
        TC.AddWhen(New TValue(1), New TValue("FACT"))
        TC.AddWhen(New TValue(4), New TValue("FCAM"))
        TC.AddWhen(New TValue(5), New TValue("NCRE"))
        TC.AddWhen(New TValue(3), New TValue("DEV"))

        ' Nothing in the WHERE tests B, so documents with no contingency history stay in the
        ' result with NULL error and access-number columns.
        Dim J_Fan As New TJoin(TTipoJoin.Left, "FE_Cola_Contingencia_Histo", "B", True)
        J_Fan.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        J_Fan.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        J_Fan.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
        J_Fan.Where(New TField("A", "SubDoc_id"), OperadoresFiltros.Igual, New TField("B", "SubDoc_id"))
        J_Fan.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
        J_Fan.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))

        Dim J_Suc As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
        J_Suc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
        J_Suc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

        ' Unlike the alerts report, the header is alias A here and every filter and join key is
        ' read from the header itself.
        With Q_TK
            .Selected(New TField("CAST(S.Suc_Id AS VARCHAR(5)) + ' - ' + S.Suc_Nombre Id_Sucursal"))
            .Selected(New TField("CONVERT(VARCHAR(10), A.Factura_Fecha, 105) Fecha_Factura"))
            .Selected(New TField("convert(varchar,A.Factura_Fecha,108)  Hora_Factura"))
            .Selected(New TField("B", "Cola_MSG_ERROR", "Error_Contingencia"))
            .Selected(New TField("A", "Factura_Id", "Numero_Factura_Sistema"))
            .Selected(New TField("B", "Factura_Numero_Acceso", "Numero_Acceso"))
            .Selected(New TField("A", "Resolucion_id", "[Autorización]"))
            .Selected(TC)
            .Selected(New TField("A", "Factura_Autorizacion_DTE", "Firma_Electronica"))
            .Selected(New TField("A", "Identificacion_Id", "Identificacion_Cliente"))
            ' The total is rounded to two decimals in SQL, so the column arrives already rounded.
            .Selected(New TField("Round(A.Factura_Total,2) MontoTotal_Fact"))

            ' TC is the same instance in both queries, so both halves produce Tipo_DTE from the
            ' same mapping.
            .From(New TFrom("Ticket_Encabezado", "A", True))
            .From(J_Fan)
            .From(J_Suc)


            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Documentos))
            .Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.En, New TConjunto(_Param.SubDocumentos))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Same inclusive-day range as the alerts report: from Fecha_Inicio up to, but not
            ' including, Fecha_Fin plus one day.
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

        End With

        With Q_Fact
            .Selected(New TField("CAST(S.Suc_Id AS VARCHAR(5)) + ' - ' + S.Suc_Nombre Id_Sucursal"))
            .Selected(New TField("CONVERT(VARCHAR(10), A.Factura_Fecha, 105) Fecha_Factura"))
            .Selected(New TField("convert(varchar,A.Factura_Fecha,108)  Hora_Factura"))
            .Selected(New TField("B", "Cola_MSG_ERROR", "Error_Contingencia"))
            .Selected(New TField("A", "Factura_Id", "Numero_Factura_Sistema"))
            .Selected(New TField("B", "Factura_Numero_Acceso", "Numero_Acceso"))
            .Selected(New TField("A", "Resolucion_id", "[Autorización]"))
            .Selected(TC)
            .Selected(New TField("A", "Factura_Autorizacion_DTE", "Firma_Electronica"))
            .Selected(New TField("A", "Identificacion_Id", "Identificacion_Cliente"))
            .Selected(New TField("Round(A.Factura_Total,2) MontoTotal_Fact"))

            .From(New TFrom("Factura_Encabezado", "A", True))
            .From(J_Fan)
            .From(J_Suc)


            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Documentos))
            .Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.En, New TConjunto(_Param.SubDocumentos))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

            .OrdenBy("", "Id_Sucursal", TipoOrden.Ascendente)
            .OrdenBy("", "Fecha_Factura", TipoOrden.Ascendente)
            .OrdenBy("", "Hora_Factura", TipoOrden.Ascendente)
        End With

        ' Both queries select the same aliases in the same order, ticket query first.
        _Union.AddSql(Q_TK)
        _Union.AddSql(Q_Fact)
    End Sub

    ''' <summary>
    ''' The table is added as returned, with no renaming or post-processing; a Nothing table adds
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(Dt)
        End If
    End Sub


End Class
