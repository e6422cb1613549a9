' Validates an uploaded grid, passed as a DataTable whose first column holds article codes and
' whose other columns hold quantities per Suc_Id, using work tables in SQL Server. The grid is
' bulk-copied into a table with a per-call name, and each row is checked in order: blank or long
' code, equivalents, CEDI distribution, existence, duplicates, and provider link and cost. If no
' row fails, the quantities are spread into a second table with one row per code and Suc_Id, and
' those rows are checked again. Each check writes only to rows whose MsgError is still empty, so a
' row keeps its first failure. Results are left in _Data as an "Error" table of messages or a
' "Proveedor" table, and both work tables are dropped on the success path and in the Catch.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TSugerido
  Inherits TManagerTable

#Region "Métodos Compartidos"

  ''' <summary>
  ''' Returns True whenever validation runs to the end, even when rows failed, because row failures
  ''' appear only as the "Error" table in _Data. False means an exception occurred. pTipoProv
  ''' selects the rules: 1 adds the CEDI checks, and 2 and 3 resolve providers from the set passed
  ''' in pProveedores.
  ''' </summary>
  Public Function ValidaExcelMasivo(ByVal pEmp_Id As Integer, ByVal pTipoProv As Integer, ByVal pCedi_Id As Integer, ByVal pDataTable As DataTable, pProveedores As String) As Boolean
    ValidaExcelMasivo = False

    ' The Suc_Id sits between parentheses in each caption, so splitting on both characters and
    ' taking element 1 extracts it. For example, "Sucursal (12)" splits into "Sucursal ", "12" and
    ' "", which gives column SUC_12. A caption with no parenthesis leaves a single element, so
    ' index 1 raises and the call ends in the outer Catch.
    Dim vChar() As Char = {"(", ")"}
    ' Slot 0 is never filled because column 0 holds the article code, which is why the per-Suc_Id
    ' loop later skips Nothing entries.
    Dim vCampos(pDataTable.Columns.Count - 1) As String
    Dim vGuid As String = System.Guid.NewGuid.ToString
    ' The first eight characters of a new GUID make the names distinct per call. These are
    ' ordinary tables rather than # temp tables, so they stay visible across the separate
    ' SqlConnection, SqlBulkCopy and _Transaccion.Conexion sessions used below.
    Dim vNameTableTemp As String = "Temp_Sugerido" & Mid(vGuid, 1, 8)
    Dim vNameTableTempFinal As String = vNameTableTemp & "_Detalle"
    Dim vDataSet As New DataSet

    Try
      ' Creación de Tabla(s) temporal(es)

      Using vConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
        Try
          Dim vStr As New System.Text.StringBuilder("")
          vStr.Append("Create Table " & vNameTableTemp & " (")
          vStr.Append("Cod_Articulo Varchar(50),")

          For i As Integer = 1 To pDataTable.Columns.Count - 1
            ' Each caption is wrapped in brackets with any "]" doubled, so it stays a single
            ' identifier. vCampos keeps the undoubled form. Varchar(25) keeps quantities as raw
            ' text until the detail checks.
            vStr.Append("[SUC_" & pDataTable.Columns(i).Caption.Split(vChar)(1).Replace("]", "]]") & "] Varchar(25),")
            vCampos(i) = "SUC_" & pDataTable.Columns(i).Caption.Split(vChar)(1)
          Next

          ' The identity starts at 2, so the first data row is reported as "fila 2", the next as
          ' 3, and so on. As the last column and an identity, it gets no data from the bulk copy.
          vStr.Append("Linea int IDENTITY(2,1),")
          vStr.Append(")")

          Dim vCmd As New SqlCommand(vStr.ToString, vConn)
          vCmd.Connection.Open()
          vCmd.ExecuteNonQuery()

        Catch ex As Exception
          ' Rethrowing with the message sends control to the outer Catch, which drops whatever
          ' work tables exist and returns False.
          Throw New Exception(ex.Message)
        End Try
      End Using

      ' Populating Data

      Using vSqlBulkCopy As New SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
        vSqlBulkCopy.DestinationTableName = vNameTableTemp
        vSqlBulkCopy.BulkCopyTimeout = 30
        Try
          ' With no column mappings, SqlBulkCopy matches columns by ordinal. DataTable column 0
          ' goes to Cod_Articulo and column i goes to the i-th SUC_ column, so the working columns
          ' must be added only after this copy.
          vSqlBulkCopy.WriteToServer(pDataTable)
        Catch ex As Exception
          Throw New Exception(ex.Message)
        End Try
      End Using

      Dim vSqlText As New System.Text.StringBuilder("")
      ' Emp_Id, Prov_Id, Articulo_Id, Prov_Costo and MsgError are added after the copy so they
      ' cannot shift the ordinal mapping. All five ALTER statements go in one batch.
      vSqlText.Append("Alter Table " & vNameTableTemp & " add Emp_Id smallint ")
      vSqlText.Append("Alter Table " & vNameTableTemp & " add Prov_Id Int ")
      vSqlText.Append("Alter Table " & vNameTableTemp & " add Articulo_Id Varchar(50) ")
      vSqlText.Append("Alter Table " & vNameTableTemp & " add Prov_Costo Money ")
      vSqlText.Append("Alter Table " & vNameTableTemp & " add MsgError Varchar(250) ")

      Using vConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
        Dim vCmd As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & vNameTableTemp & "') Begin " & vSqlText.ToString & "  End", vConn)
        vCmd.Connection.Open()
        vCmd.ExecuteNonQuery()
      End Using

      vSqlText.Clear()
      ' Sets the starting state of every row. Articulo_Id begins as the uploaded code and may be
      ' replaced by an equivalent below. Prov_Id and Prov_Costo begin at 0 so missing values can
      ' be detected later. MsgError = '' is the "no error yet" marker that every following check
      ' filters on.
      vSqlText.Append("Update " & vNameTableTemp & " set Emp_Id = " & pEmp_Id & ", Prov_Id = 0, Articulo_Id = Cod_Articulo, Prov_Costo = 0, MsgError = '' ")

      Using vConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
        Dim vCmd As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & vNameTableTemp & "') Begin " & vSqlText.ToString & "  End", vConn)
        vCmd.Connection.Open()
        vCmd.ExecuteNonQuery()
      End Using

      ' Validación de Campos
      ' Cod_Articulo en Blanco

      With New TUpdate(_Transaccion.Conexion)
        .Table = vNameTableTemp
        ' First check: a blank code gets a message naming its Linea.
        .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TValue(" debe indicar el artículo."), " "), " "))
        .Where(New TField("Cod_Articulo"), OperadoresFiltros.Igual, New TValue(""))
        If Not .Execute Then Throw New Exception(.MSG_Error)
      End With

      ' Cod_Articulo mayor a 25 Caracteres
      With New TUpdate(_Transaccion.Conexion)
        .Table = vNameTableTemp
        .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" excede los 25 caracteres."), " "), " "), " "), " "))
        ' Only rows still without a message are considered, so a blank-code message is never
        ' overwritten. The limit is 25 characters even though the columns are Varchar(50).
        .Where(New TField("Len(Cod_Articulo)"), OperadoresFiltros.Mayor, New TValue(25))
        .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
        If Not .Execute Then Throw New Exception(.MSG_Error)
      End With

      Dim vJoin As TJoin

      ' Verifica si es un Articulo que fue remplazado por un Equivalente y actualiza el Id
      vJoin = New TJoin(TTipoJoin.Inner, "Articulo_Equivalente", "B", True)
      ' When the uploaded code matches an Equivalente_Id, Articulo_Id becomes the article it maps
      ' to, so the later existence, duplicate and provider checks work on the resolved id. Codes
      ' with no match keep their own value.
      vJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
      vJoin.Where(New TField("B", "Equivalente_Id"), OperadoresFiltros.Igual, New TField("A", "Cod_Articulo"))

      With New TUpdate(_Transaccion.Conexion)
        .Table = vNameTableTemp
        .SetValue("Articulo_Id", New TField("B", "Articulo_Id"))
        .From(New TFrom(vNameTableTemp, "A", True))
        .From(vJoin)
        .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
        If Not .Execute Then Throw New Exception(.MSG_Error)
      End With

      ' In CEDI mode, resolved articles whose Articulo_Distribucion_CEDI flag is false are
      ' flagged. Ids missing from Articulo are skipped here by the inner join and are caught by
      ' the existence check next.
      If pTipoProv = 1 Then
        ' Validación de Articulos que no son distribuidos por el Cedi

        Dim vJoinCedi As New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
        vJoinCedi.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        vJoinCedi.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

        With New TUpdate(_Transaccion.Conexion)
          .Table = vNameTableTemp
          .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(", no es distribuido por el CEDI."), " "), " "), " "), " "))
          .From(New TFrom(vNameTableTemp, "A", True))
          .From(vJoinCedi)
          .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
          .Where(New TField("Articulo_Distribucion_CEDI"), OperadoresFiltros.Igual, New TValue(False))
          If Not .Execute Then Throw New Exception(.MSG_Error)
        End With
      End If

      ' Cod_Articulo debe existir

      vJoin = New TJoin(TTipoJoin.Left, "Articulo", "B", True)
      vJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
      vJoin.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

      With New TUpdate(_Transaccion.Conexion)
        .Table = vNameTableTemp
        .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" no existe."), " "), " "), " "), " "))
        .From(New TFrom(vNameTableTemp, "A", True))
        .From(vJoin)
        .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
        ' The left join leaves the B columns Null when no Articulo row matches the company and
        ' resolved id, so a Null B.Emp_Id marks an unknown code.
        .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
        If Not .Execute Then Throw New Exception(.MSG_Error)
      End With

      ' Articulos o Equivalentes Duplicados

      Dim vQry As New TQuery(_Transaccion.Conexion)
      vQry.Clear()
      vQry.Selected(New TField("Articulo_Id"))
      vQry.From(New TFrom(vNameTableTemp, "A", True))
      ' The having clause is passed inside the grouping text. Grouping by the resolved Articulo_Id
      ' makes a code and its equivalent count as one article. For example, codes X and Y, where Y
      ' is an equivalent of X, both resolve to X, give a count of 2, and both rows are flagged.
      ' The subquery counts rows regardless of MsgError.
      vQry.GroupBy("A", "Articulo_Id having count(1)>1 ")

      With New TUpdate(_Transaccion.Conexion)
        .Table = vNameTableTemp
        .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" ó su equivalente se encuentra mas de una vez en el archivo."), " "), " "), " "), " "))
        .From(New TFrom(vNameTableTemp, "A", True))
        .From(New TFrom(vQry, "TMP"))
        .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
        .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))
        If Not .Execute Then Throw New Exception(.MSG_Error)
      End With

      ' Mode 2 matches providers with Prov_Extranjero 0 and mode 3 matches those with
      ' Prov_Extranjero 1, in both cases limited to the ids in pProveedores.
      If pTipoProv = 2 Or pTipoProv = 3 Then

        ' Articulo debe pertenecer a los Proveedores Seleccionados, Extranjero o Nacional

        Dim vJoinAxP As New TJoin(TTipoJoin.Inner, "Articulo_x_Proveedor", "B", True)

        vJoinAxP.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        vJoinAxP.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

        Dim vJoinPxCxC As New TJoin(TTipoJoin.Inner, "Proveedor", "C", True)

        vJoinPxCxC.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        vJoinPxCxC.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("C", "Prov_Id"))

        Dim vQryInt As New TQuery(_Transaccion.Conexion)
        vQryInt.Selected(New TField("B", "Articulo_Id"))
        vQryInt.Selected(New TField("B", "Prov_Id"))
        vQryInt.Selected(New TField("B", "Prov_Costo"))
        vQryInt.From(New TFrom(vNameTableTemp, "A", True))
        vQryInt.From(vJoinAxP)
        vQryInt.From(vJoinPxCxC)

        vQryInt.Where(New TField("C", "Prov_Extranjero"), OperadoresFiltros.Igual, New TValue(IIf(pTipoProv = 2, 0, 1)))
        vQryInt.Where(New TField("C", "Prov_Id"), OperadoresFiltros.En, New TConjunto(pProveedores))


        Dim vJoinAxP2 As New TJoin(TTipoJoin.Inner, vQryInt, "B")

        ' The provider lookup becomes derived table B, joined on resolved Articulo_Id. The update
        ' then copies its Prov_Id and Prov_Costo onto matching rows, including rows that already
        ' carry a message.
        vJoinAxP2.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

        With New TUpdate(_Transaccion.Conexion)

          .Table = vNameTableTemp

          .SetValue("Prov_id", New TField("B", "Prov_Id"))
          .SetValue("Prov_Costo", New TField("B", "Prov_Costo"))

          .From(New TFrom(vNameTableTemp, "A", True))
          .From(vJoinAxP2)

          If Not .Execute Then Throw New Exception(.MSG_Error)

        End With


        With New TUpdate(_Transaccion.Conexion)

          .Table = vNameTableTemp

          .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" no está asociado a ninguno de los proveedores seleccionados."), " "), " "), " "), " "))
          .From(New TFrom(vNameTableTemp, "A", True))
          .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
          ' A Prov_Id still at the 0 set during initialization means no selected provider matched.
          .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(0))

          If Not .Execute Then Throw New Exception(.MSG_Error)

        End With

        ' Costo del Articulo con Proveedor debe ser mayor a Cero
        With New TUpdate(_Transaccion.Conexion)

          .Table = vNameTableTemp

          .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Cod_Articulo"), New TValue(" tiene costo menor o igual a 0."), " "), " "), " "), " "))
          .From(New TFrom(vNameTableTemp, "A", True))
          .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
          ' Checks the Prov_Costo copied from Articulo_x_Proveedor. Rows flagged in the previous
          ' step are skipped because their MsgError is no longer empty.
          .Where(New TField("A", "Prov_Costo"), OperadoresFiltros.MenorOIgual, New TValue(0))

          If Not .Execute Then Throw New Exception(.MSG_Error)

        End With

      End If

      With New TQuery(_Transaccion.Conexion)
        .Selected(New TField("T", "MsgError", "Errores"))
        .From(New TFrom(vNameTableTemp, "T", True))
        .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))

        ' An "Error" table is added only when at least one row failed. Its presence is what blocks
        ' both the detail phase and the provider header below.
        If .Open AndAlso (.Data.Rows.Count > 0) Then
          .Data.TableName = "Error"
          _Data.Tables.Add(.Data)
        End If
      End With

      ' Validaciones a nivel de Detalle

      If Not _Data.Tables.Contains("Error") Then

        ' The detail table holds one row per code and Suc_Id. Cantidad stays text so the checks
        ' below can report blanks and non-numbers rather than failing on conversion.
        Using vConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
          Try
            Dim vStr As New System.Text.StringBuilder("")
            vStr.Append("Create Table " & vNameTableTempFinal & " (")
            vStr.Append("Emp_Id Smallint,")
            vStr.Append("Suc_Id Smallint,")
            vStr.Append("Bodega_Id Smallint,")
            vStr.Append("Prov_Id Int,")
            vStr.Append("Articulo_Id Varchar(50),")
            vStr.Append("Cantidad Varchar(25),")
            vStr.Append("MsgError Varchar(250),")
            vStr.Append(")")

            Dim vCmd As New SqlCommand(vStr.ToString, vConn)
            vCmd.Connection.Open()
            vCmd.ExecuteNonQuery()

          Catch ex As Exception
            Throw New Exception(ex.Message)
          End Try
        End Using

        ' Ingresar Solicitudes de Mercancia en Tabla Intermedia
        '-----------------------------------------------------------------------------------------------------------------------------
        ' Preparación de Insert y Query
        Dim vInsert As New TInsert(_Transaccion.Conexion)
        ' The insert and the query are reused for every SUC_ column and cleared at the start of
        ' each pass.
        Dim vQryIndex As New TQuery(_Transaccion.Conexion)

        For Each vCampo In vCampos

          ' Skips slot 0 of vCampos, which belongs to the code column.
          If Not IsNothing(vCampo) Then


            ' The Suc_Id comes from the column name, so SUC_12 gives 12. The inner join to that
            ' Suc_Id's Bodega_RecepcionMercaderia parameter supplies Bodega_Id. A Suc_Id without
            ' this parameter yields no rows, so its quantities never reach the detail table.
            Dim vJoinPxS As New TJoin(TTipoJoin.Inner, "Parametro_Sucursal", "B", True)
            vJoinPxS.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            vJoinPxS.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(vCampo.Replace("SUC_", "")))
            vJoinPxS.Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_RecepcionMercaderia"))


            With vQryIndex
              .Clear()
              .Selected(New TField("A", "Prov_Id"))
              .Selected(New TField("A", "Articulo_Id"))
              .Selected(New TField("A", vCampo, "Cantidad"))
              .Selected(New TField("B", "Parametro_Valor", "Bodega_Id"))
              .From(New TFrom(vNameTableTemp, "A", True))
              .From(vJoinPxS)
            End With

            With vInsert
              .Clear()
              .Table = vNameTableTempFinal
              .Into("Emp_Id", New TValue(pEmp_Id))
              .Into("Suc_Id", New TValue(vCampo.Replace("SUC_", "")))
              .Into("Bodega_Id", New TField("Bodega_Id"))
              .Into("Prov_Id", New TField("Prov_Id"))
              .Into("Articulo_Id", New TField("Articulo_Id"))
              .Into("Cantidad", New TField("Cantidad"))
              .Into("MsgError", New TValue(""))
              ' Each pass runs an INSERT ... SELECT in which every grid row becomes one detail row
              ' for this Suc_Id, with Cantidad read from that column. For example, 3 codes and 2
              ' SUC_ columns, both with the parameter, give 6 detail rows.
              .From(New TFrom(vQryIndex, "A"))
              If Not .Execute Then Throw New Exception(.MSG_Error)
            End With


          End If

        Next
        '-----------------------------------------------------------------------------------------------------------------------------


        ' Cantidad vacia
        With New TUpdate(_Transaccion.Conexion)
          .Table = vNameTableTempFinal
          ' Blank quantities are reset to "0" as well as flagged, so the later convert(decimal(12,
          ' 3), Cantidad) expressions never meet empty text.
          .SetValue("Cantidad", New TValue("0"))
          .SetValue("MsgError", New TConcat(New TValue("El valor esta blanco para cantidad del artículo "), New TConcat(New TField("Articulo_Id"), New TConcat(New TValue(" en la sucursal "), New TConcat(New TConvertToString(New TField("Suc_Id")), New TValue(" ."), " "), " "), " "), " "))
          .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
          .Where(New TField("Cantidad"), OperadoresFiltros.Igual, New TValue(""))
          If Not .Execute Then Throw New Exception(.MSG_Error)
        End With


        ' Cantidad debe ser Númerica
        With New TUpdate(_Transaccion.Conexion)
          .Table = vNameTableTempFinal
          ' Text that IsNumeric rejects gets the same reset, leaving only numeric-looking values
          ' for the conversions that follow.
          .SetValue("Cantidad", New TValue("0"))
          .SetValue("MsgError", New TConcat(New TValue("El valor no es numérico para cantidad del artículo "), New TConcat(New TField("Articulo_Id"), New TConcat(New TValue(" en la sucursal "), New TConcat(New TConvertToString(New TField("Suc_Id")), New TValue(" ."), " "), " "), " "), " "))
          .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
          .Where(New TField("Isnumeric(Cantidad)"), OperadoresFiltros.Igual, New TValue(0))
          If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ' Cantidad no debe ser menor que Cero (0)
        With New TUpdate(_Transaccion.Conexion)
          .Table = vNameTableTempFinal
          .SetValue("MsgError", New TConcat(New TValue("El valor es menor a cero para cantidad del artículo "), New TConcat(New TField("Articulo_Id"), New TConcat(New TValue(" en la sucursal "), New TConcat(New TConvertToString(New TField("Suc_Id")), New TValue(" ."), " "), " "), " "), " "))
          .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
          ' Negative quantities are flagged but left as they are.
          .Where(New TField("convert(decimal (12, 3), Cantidad)"), OperadoresFiltros.Menor, New TValue(0))
          If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ' El Artículo debe estar asociado a la Sucursal y Activo
        Dim vJoinSucursal As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "B", True)
        vJoinSucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        vJoinSucursal.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        vJoinSucursal.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

        With New TUpdate(_Transaccion.Conexion)
          .Table = vNameTableTempFinal
          .SetValue("MsgError", New TConcat(New TValue("El artículo "), New TConcat(New TField("A", "Articulo_Id"), New TConcat(New TValue(" no esta activo para la sucursal "), New TConcat(New TConvertToString(New TField("A", "Suc_Id")), New TValue(" ."), " "), " "), " "), " "))
          .From(New TFrom(vNameTableTempFinal, "A", True))
          .From(vJoinSucursal)
          .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
          ' Only positive quantities must be active for the Suc_Id, so a zero quantity passes
          ' whatever AxS_Activo holds.
          .Where(New TField("convert(decimal (12, 3), Cantidad)"), OperadoresFiltros.Mayor, New TValue(0))
          .Where(New TField("AxS_Activo"), OperadoresFiltros.Igual, New TValue(0))
          If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ' El Artículo debe estar asociado a la Sucursal-Bodega y Activo
        Dim vJoinBodega As New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "B", True)
        vJoinBodega.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        vJoinBodega.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        vJoinBodega.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
        vJoinBodega.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

        With New TUpdate(_Transaccion.Conexion)
          .Table = vNameTableTempFinal
          .SetValue("MsgError", New TConcat(New TValue("El artículo "), New TConcat(New TField("A", "Articulo_Id"), New TConcat(New TValue(" no esta activo para la bodega "), New TConcat(New TConvertToString(New TField("A", "Bodega_Id")), New TValue(" ."), " "), " "), " "), " "))
          .From(New TFrom(vNameTableTempFinal, "A", True))
          .From(vJoinBodega)
          .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
          .Where(New TField("convert(decimal (12, 3), Cantidad)"), OperadoresFiltros.Mayor, New TValue(0))
          ' Applies the same rule at Bodega_Id level, using the Bodega_Id taken from the
          ' Bodega_RecepcionMercaderia parameter.
          .Where(New TField("AxB_Activo"), OperadoresFiltros.Igual, New TValue(0))
          If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ' Solo aplica para proveedor tipo Cedi
        If pTipoProv = 1 Then

          ' Carga el Id del Proveedor del Cedi
          Dim vJoinPxCxC As New TJoin(TTipoJoin.Inner, "Sucursal", "B", True)

          ' In CEDI mode every detail row still has Prov_Id 0, because the provider lookup ran
          ' only for modes 2 and 3. Here it is replaced by the Prov_Id that
          ' Proveedor_Cedi_x_Cadena assigns, for pCedi_Id, to the Cadena_Id of the row's Sucursal.
          vJoinPxCxC.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
          vJoinPxCxC.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

          Dim vJoinCxC As New TJoin(TTipoJoin.Inner, "Proveedor_Cedi_x_Cadena", "C", True)

          vJoinCxC.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
          vJoinCxC.Where(New TField("C", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(pCedi_Id))
          vJoinCxC.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))


          With New TUpdate(_Transaccion.Conexion)
            .Table = vNameTableTempFinal
            .SetValue("Prov_id", New TField("C", "Prov_Id"))
            .From(New TFrom(vNameTableTempFinal, "A", True))
            .From(vJoinPxCxC)
            .From(vJoinCxC)


            If Not .Execute Then Throw New Exception(.MSG_Error)

          End With

          With New TUpdate(_Transaccion.Conexion)

            .Table = vNameTableTempFinal

            .SetValue("MsgError", New TConcat(New TValue("En la sucursal "), New TConcat(New TConvertToString(New TField("A", "Suc_Id")), New TValue(" no se pudo determinar el proveedor relacionado al cedi."), " "), " "))
            .From(New TFrom(vNameTableTempFinal, "A", True))
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' Rows whose Sucursal found no Cadena_Id mapping keep Prov_Id 0 and are flagged.
            .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(0))

            If Not .Execute Then Throw New Exception(.MSG_Error)

          End With

          ' Bodega del Cedi
          Dim vBodega_Cedi As Integer = 0
          With New TQuery(_Transaccion.Conexion)
            .Selected(New TField("Parametro_Valor"))
            .From(New TFrom("Parametro_Sucursal", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pCedi_Id))
            .Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_Facturacion"))
            ' The CEDI Bodega_Id comes from the Bodega_Facturacion parameter of pCedi_Id. If the
            ' parameter is absent, vBodega_Cedi stays 0 and the join below looks for Bodega_Id 0.
            If .Open AndAlso .RowCount > 0 Then vBodega_Cedi = CInt(.Data.Rows(0)("Parametro_Valor"))
          End With

          'El Articulo debe estar asociado al Cedi


          Dim vJoin2 As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "B", True)
          vJoin2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
          vJoin2.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pCedi_Id))
          vJoin2.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(vBodega_Cedi))
          vJoin2.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))


          With New TUpdate(_Transaccion.Conexion)
            .Table = vNameTableTempFinal
            .SetValue("MsgError", New TConcat(New TValue("El artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" no esta asociado al CEDI "), " "), " "))
            .From(New TFrom(vNameTableTempFinal, "A", True))
            .From(vJoin2)
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            ' Null B columns from the left join mean the code has no Articulo_x_Bodega row at
            ' pCedi_Id and vBodega_Cedi.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
            If Not .Execute Then Throw New Exception(.MSG_Error)
          End With

        End If

        With New TQuery(_Transaccion.Conexion)
          .Selected(New TField("T", "MsgError", "Errores"))
          .From(New TFrom(vNameTableTempFinal, "T", True))
          .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))

          ' This runs only when the first phase added no "Error" table, so one call never adds two
          ' tables with that name.
          If .Open AndAlso (.Data.Rows.Count > 0) Then
            .Data.TableName = "Error"
            _Data.Tables.Add(.Data)
          End If

        End With

      End If

      ' Encabezado de Proveedores
      If Not _Data.Tables.Contains("Error") Then


        With New TQuery(_Transaccion.Conexion)

          .Selected(New TField("T", "Prov_Id", "Proveedor"))
          .From(New TFrom(vNameTableTemp, "T", True))
          ' Lists each provider id once and leaves out rows still at 0. The table is added
          ' whenever the query opens, even if it returns no rows.
          .Where(New TField("T", "Prov_Id"), OperadoresFiltros.Diferente, New TValue(0))
          .GroupBy("T", "Prov_Id")

          If .Open Then

            .Data.TableName = "Proveedor"
            _Data.Tables.Add(.Data)
          End If

        End With

      End If

      ' Both drops are guarded by existence checks, so the same statement works whether or not the
      ' detail table was ever created.
      Using vConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
        Dim vCmd As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & vNameTableTempFinal & "') Begin Drop Table " & vNameTableTempFinal & " End If Exists(Select 1 From sys.objects Where Name = '" & vNameTableTemp & "') Begin Drop Table " & vNameTableTemp & " End" _
                                        , vConn)
        vCmd.Connection.Open()
        vCmd.ExecuteNonQuery()
      End Using


      Return True

    Catch ex As Exception
      ' The same cleanup runs on failure, because the work tables are ordinary tables and would
      ' otherwise remain in the database.
      Using vConn As New SqlConnection(_Transaccion.Conexion.StringDeConexion)
        Dim vCmd As New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & vNameTableTempFinal & "') Begin Drop Table " & vNameTableTempFinal & " End If Exists(Select 1 From sys.objects Where Name = '" & vNameTableTemp & "') Begin Drop Table " & vNameTableTemp & " End" _
                                        , vConn)
        vCmd.Connection.Open()
        vCmd.ExecuteNonQuery()
      End Using
      ' The failure is logged and its text is kept in _MsgError before the method returns False.
      MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try

  End Function

#End Region

End Class
