' Reads, generates, validates and sends accounting entries (asientos) stored in a header table,
' CON_Asiento_Encabezado, and a detail table, CON_Asiento_Detalle. The key fields in _Cols
' (company, chain, branch, type code and entry id) drive almost every query. ListKey and
' Record_Load fill _Cols from one header row. Enviar_Asiento instead overwrites those keys for
' each entry it receives, then calls Asiento_Cuadra, the two emptiness checks and
' Actualizar_Estado, which all read the same keys. List and Devuelve_Asientos_Exportar put result
' tables into the inherited _Data for display or export, and the Modificar methods patch account
' and cost-centre codes inside a transaction.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TAsiento
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the current record and is the source of every key filter, so callers set its key
    ''' fields before calling ListKey, Llenar_Detalle or the validation methods.
    ''' </summary>
    Private _Cols As New TRegAsiento
    Public Sub New(pConexion As Acceso_Generico)

        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Replacing the record also replaces the keys that later queries and updates filter on.
    ''' </summary>
    Public Property Col() As TRegAsiento
        Get
            Return _Cols
        End Get
        Set(value As TRegAsiento)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Insert, Modify and Remove all return False without touching the database, so the generic
    ''' record operations do nothing for this table.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Return False
    End Function

    Public Overrides Function Modify() As Boolean

        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Loads one entry by its full key taken from _Cols, including the raw type code in _Cols.Tipo,
    ''' together with its branch name and the creator's user name.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Cadena_id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Asiento_Id"))
            Qry.Selected(New TField("A", "Asiento_Estado"))
            Qry.Selected(New TField("S", "Suc_Nombre"))
            ' The alias Tipo is the column name that Record_Load reads, both to fetch the detail
            ' lines and to pick the display label.
            Qry.Selected(New TField("A", "Asiento_Tipo", "Tipo"))
            Qry.Selected(New TField("A", "Asiento_Usuario_Crea"))
            Qry.Selected(New TField("U", "Usuario_Nombre"))
            Qry.Selected(New TField("A", "Asiento_Fecha_Crea"))
            Qry.Selected(New TField("A", "Asiento_Debito_Total"))
            Qry.Selected(New TField("A", "Asiento_Credito_Total"))
            Qry.Selected(New TField("A", "Asiento_Diferencia_Total"))

            Qry.From(New TFrom("CON_Asiento_Encabezado", "A", True))
            Qry.From(New TFrom("Sucursal", "S", True))
            Qry.From(New TFrom("Seg_Usuario", "U", True))

            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Qry.Where(New TField("A", "Asiento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Id))

            ' These column-to-column conditions act as the joins to Sucursal and Seg_Usuario, so
            ' an entry with no matching branch or user row produces no result.
            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            Qry.Where(New TField("U", "Usuario_id"), OperadoresFiltros.Igual, New TField("A", "Asiento_Usuario_Crea"))

            If Qry.Open Then
                If Qry.RowCount > 0 Then

                    ' Order matters here: Clear empties _Data before the new table is added, and
                    ' Record_Load reads row 0 of table 0.
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Qry.Data)
                    Record_Load()

                    Return True
                Else
                    ' Unlike List, an empty result counts as a failure here, and _Cols is reset to
                    ' its initial values.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches headers using the Param filters. Unlike ListKey, a result with zero rows still
    ''' returns True and only sets _Eof. _Cols is reinitialised afterwards, so it no longer
    ''' describes any single entry.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            ' Turns stored state codes into labels, with INDEFINIDO as the default. Both DE and NC
            ' display as DESCUADRADO, and the DE filter further down depends on that pairing.
            Dim xEstado As New TCase(New TField("A", "Asiento_Estado"), New TValue("INDEFINIDO"), "Estado")
            xEstado.AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            xEstado.AddWhen(New TValue("DE"), New TValue("DESCUADRADO"))
            xEstado.AddWhen(New TValue("CN"), New TValue("CUENTAS NULAS"))
            xEstado.AddWhen(New TValue("NC"), New TValue("DESCUADRADO"))
            xEstado.AddWhen(New TValue("EN"), New TValue("ENVIADO"))
            xEstado.AddWhen(New TValue("NC"), New TValue("DESCUADRADO"))

            ' Turns type codes into labels using the Asiento_Tipo enum names; any code not listed
            ' shows as an empty string.
            Dim xTipo As New TCase(New TField("A", "Asiento_Tipo"), New TValue(""), "Tipo")
            xTipo.AddWhen(New TValue(Asiento_Tipo.COM.ToString), New TValue("Compras"))
            xTipo.AddWhen(New TValue(Asiento_Tipo.COM_EXT.ToString), New TValue("Compras Exterior"))
            xTipo.AddWhen(New TValue(Asiento_Tipo.FACT_CON.ToString), New TValue("Facturas Contado"))
            xTipo.AddWhen(New TValue(Asiento_Tipo.FACT_CRE.ToString), New TValue("Facturas Crédito"))
            xTipo.AddWhen(New TValue(Asiento_Tipo.INV_SUC.ToString), New TValue("Inv. Sucursal"))
            xTipo.AddWhen(New TValue(Asiento_Tipo.APART.ToString), New TValue("Adelanto Cliente"))

            xTipo.AddWhen(New TValue(Asiento_Tipo.SERV_EXT.ToString), New TValue("Servicio Externo"))
            xTipo.AddWhen(New TValue(Asiento_Tipo.COM_EXT_CON.ToString), New TValue("Comp. Exterior a Conta"))
            xTipo.AddWhen(New TValue(Asiento_Tipo.RET_DIV.ToString), New TValue("Retiro Diversificado"))

            Dim Qry As New TQuery(_Transaccion.Conexion)

            ' Tipo_Id joins the type code and the id with a pipe, so COM and 100 give COM|100,
            ' matching the type and id fields in the strings Enviar_Asiento parses.
            Qry.Selected(New TConcat("A", "Asiento_Tipo", "A", "Asiento_Id", "Tipo_Id", "|"))
            Qry.Selected(New TField("A", "Asiento_Id", "Id"))
            Qry.Selected(New TField("A", "Cadena_id", "EmpConta"))
            Qry.Selected(New TField("A", "Suc_id", "Sucursal"))
            Qry.Selected(New TField("B", "Suc_Nombre", "Nombre"))
            Qry.Selected(New TDateTOString(New TField("A", "Asiento_Fecha_Crea"), FormatoFechas.ddMMYYYY, "Fecha"))
            Qry.Selected(xTipo)
            Qry.Selected(xEstado)

            Qry.Selected(New TField("A", "Asiento_Credito_Total", "Crédito"))
            Qry.Selected(New TField("A", "Asiento_Debito_Total", "Débito"))
            Qry.Selected(New TField("A", "Asiento_Diferencia_Total", "Diferencia"))

            Qry.From(New TFrom("CON_Asiento_Encabezado", "A", True))
            Qry.From(New TFrom("Sucursal", "B", True))

            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A branch of 0, a type of "0" and an empty state each mean "all" and add no
            ' condition.
            If Param.Sucursal > 0 Then Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            If Param.Tipo_Asiento <> "0" Then Qry.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(Param.Tipo_Asiento))

            ' The date range is half-open: FechaDesde is inclusive and FechaHasta plus one day is
            ' exclusive. With FechaHasta on the 10th, an entry created at 23:59 on the 10th is
            ' included, whatever time FechaHasta carries.
            Qry.Where(New TField("A", "Asiento_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Qry.Where(New TField("A", "Asiento_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.AddDays(1)))

            Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Qry.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))


            ' A DE filter is sent as two WhereOR conditions, one for NC and one for DE, so entries
            ' stored under either code appear, matching how xEstado labels both.
            If Param.Estado <> "" Then
                If Param.Estado = "DE" Then
                    Qry.WhereOR(New TField("A", "Asiento_Estado"), OperadoresFiltros.Igual, New TValue("NC"))
                    Qry.WhereOR(New TField("A", "Asiento_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
                Else
                    Qry.Where(New TField("A", "Asiento_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
                End If
            End If
            If Qry.Open Then

                _Eof = Qry.RowCount <= 0

                Me.Clear()
                _Data.Tables.Add(Qry.Data)
                ' A successful search clears any earlier error text.
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "List")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    'SP para generar los asientos 
    Public Function Generar_Asiento(ByVal pSucursales As String, pTipos_Asiento As String) As Boolean
        ' Runs Con_Asientos_Generar once per branch in pSucursales, a pipe-separated list: "3|7"
        ' gives two calls, for branches 3 and 7. Every call sends _Cols.Emp_id and
        ' _Cols.Usuario_Crea, so both must be set before calling.
        Try
            Dim sp As New TStoreProcedure(_Transaccion.Conexion)

            Dim SpSucursal As String() = pSucursales.Split("|")
            For Each suc As String In SpSucursal
                ' Clear resets the procedure name and parameters, so each iteration sends exactly
                ' three parameters.
                sp.Clear()
                sp.SpName = "Con_Asientos_Generar"

                sp.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
                ' CInt throws on a non-numeric entry, and a failed execute is turned into an
                ' exception. Either one ends the loop, while procedures already run for earlier
                ' branches are not undone here.
                sp.Param(New TValue(CInt(suc)), TTipoParamSP.Input)
                sp.Param(New TValue(_Cols.Usuario_Crea), TTipoParamSP.Input)

                If Not sp.Execute Then
                    Throw New Exception(sp.MSG_Error)
                End If
            Next

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a batch of entries, each encoded as "emp|chain|branch|type|id|user" and joined by "-",
    ''' for example "1|2|5|COM|100|7-1|2|6|COM|101|7". Each item is copied into _Cols before any
    ''' check, because Asiento_Cuadra, both emptiness checks, Actualizar_Estado and the send
    ''' procedure all read their keys from there.
    ''' </summary>
    Public Function Enviar_Asiento(ByVal pAsientos_Info As String, pConsolidado As Boolean) As Boolean
        Try
            Dim sp As New TStoreProcedure(_Transaccion.Conexion)
            Dim xAsiento As String()
            Dim xAsientos As String() = pAsientos_Info.Split("-")
            For Each asi As String In xAsientos
                ' An item with fewer than six fields raises an index exception, which the catch
                ' block below reports as a general failure.
                xAsiento = asi.Split("|")
                _Cols.Emp_id = xAsiento(0)
                _Cols.Cadena_id = xAsiento(1)
                _Cols.Suc_id = xAsiento(2)
                _Cols.Tipo = xAsiento(3)
                _Cols.Asiento_Id = xAsiento(4)
                _Cols.Usuario_Envia = xAsiento(5)

                ' Checks run in this order: balance, then accounts, then cost centres. An
                ' unbalanced entry is marked DE and the loop moves on; an empty account or cost
                ' centre marks the entry CN and ends the whole batch with False.
                If Asiento_Cuadra() Then
                    If Not Asiento_Tiene_Cuentas_Vacias() Then
                        If Not Asiento_Tiene_Centros_Vacios() Then
                            sp.Clear()
                            sp.SpName = "CON_Asiento_Enviar"
                            sp.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
                            sp.Param(New TValue(_Cols.Suc_id), TTipoParamSP.Input)
                            sp.Param(New TValue(_Cols.Tipo), TTipoParamSP.Input)
                            sp.Param(New TValue(_Cols.Asiento_Id), TTipoParamSP.Input)
                            sp.Param(New TValue(_Cols.Usuario_Envia), TTipoParamSP.Input)
                            ' pConsolidado is passed unchanged as the last parameter of every
                            ' send.
                            sp.Param(New TValue(pConsolidado), TTipoParamSP.Input)


                            ' A failed send ends the batch at once, and that entry's state is left
                            ' as it was.
                            If Not sp.Execute Then
                                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sp.MSG_Error, "Enviar_Asiento")
                                _MsgError = sp.MSG_Error
                                Return False
                            End If
                        Else
                            ' The result of Actualizar_Estado is not checked, and the message
                            ' below replaces any error text it stored.
                            Call Actualizar_Estado("CN")
                            _MsgError = "No se pudo realizar el envio, ya que existen centros de costo nulos"
                            Return False
                        End If
                    Else
                        Call Actualizar_Estado("CN")
                        _MsgError = "No se pudo realizar el envio, ya que existen cuentas nulas"
                        Return False
                    End If
                Else
                    ' The entry is only flagged, so the method can return True even when every
                    ' item was unbalanced and none was sent.
                    Call Actualizar_Estado("DE")
                End If

            Next
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns True when any detail line of the current entry has an empty account code. A failed
    ''' query or an exception also returns True, so Enviar_Asiento treats an unreadable entry as
    ''' having empty accounts and stops the batch.
    ''' </summary>
    Public Function Asiento_Tiene_Cuentas_Vacias() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("Consecutivo"))
            Qry.From(New TFrom("Con_Asiento_Detalle", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_id))
            Qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Qry.Where(New TField("Asiento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Id))
            Qry.Where(New TField("Asiento_Cuenta_Conta"), OperadoresFiltros.Igual, New TValue(""))

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Asiento_Tiene_Cuentas_Vacias")
                _MsgError = Qry.MSG_Error
                Return True
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return True
        End Try
    End Function

    ''' <summary>
    ''' In one transaction, first sets account pCuenta on the matching detail lines of a single
    ''' entry, then on the definition rows. The second update has no Cadena or Asiento_Id condition,
    ''' so it covers every definition row with the same company, branch, type and account id. If
    ''' either update fails, an exception is thrown and both are rolled back.
    ''' </summary>
    Public Function Modificar_Cuentas(ByVal pNombre As String, ByVal pCuenta As String, pTipoAsiento As String, ByVal Param As ParamFilter) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Upd As New TUpdate(_Transaccion.Conexion)


            Upd.Table = "CON_Asiento_Detalle"
            Upd.SetValue("Asiento_Cuenta_Conta", New TValue(pCuenta))
            Upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Upd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            Upd.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Upd.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pTipoAsiento))
            Upd.Where(New TField("Asiento_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Upd.Where(New TField("Asiento_Cuenta_ID"), OperadoresFiltros.Igual, New TValue(Param.CuentaID))

            If Upd.Execute Then
                Upd.Clear()
                Upd.Table = "CON_Asiento_Definicion"
                Upd.SetValue("Asiento_Cuenta_Conta", New TValue(pCuenta))
                Upd.SetValue("Asiento_Cuenta_Conta_Nombre", New TValue(pNombre))
                Upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                Upd.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                Upd.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pTipoAsiento))
                Upd.Where(New TField("Asiento_Cuenta_id"), OperadoresFiltros.Igual, New TValue(Param.CuentaID))

                If upd.Execute Then
                    _Transaccion.Commit()
                    Return True
                Else
                    Throw New Exception(Upd.MSG_Error)
                End If
            Else
                Throw New Exception(Upd.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets cost centre pCentro on the detail lines of one entry and account id, but only on lines
    ''' whose centre is still empty; lines that already have a centre keep it. Unlike
    ''' Modificar_Cuentas, this method does not touch the definition table.
    ''' </summary>
    Public Function Modificar_CentroCosto(ByVal pNombre As String, ByVal pCentro As String, pTipoAsiento As String, ByVal Param As ParamFilter) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Upd As New TUpdate(_Transaccion.Conexion)

            Upd.Table = "CON_Asiento_Detalle"
            Upd.SetValue("Asiento_CC_Conta", New TValue(pCentro))
            Upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Upd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            Upd.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Upd.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pTipoAsiento))
            Upd.Where(New TField("Asiento_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Upd.Where(New TField("Asiento_Cuenta_ID"), OperadoresFiltros.Igual, New TValue(Param.CuentaID))
            Upd.Where(New TField("Asiento_CC_Conta"), OperadoresFiltros.Igual, New TValue(""))

            If Upd.Execute Then
                _Transaccion.Commit()
                Return True
            Else
                Throw New Exception(Upd.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds an export of detail lines for the entries listed in pDsCuentas.Tables(0). It
    ''' bulk-loads that list into a new table, joins it to CON_Asiento_Detalle, turns account ids
    ''' into readable labels and stores the result in _Data. The helper table is dropped on success,
    ''' on an empty result and in the catch block.
    ''' </summary>
    Public Function Devuelve_Asientos_Exportar(pDsCuentas As System.Data.DataSet) As Boolean

        ' The table name uses the first eight characters of a new GUID, its first hex group:
        ' "3f2a9c1b-..." gives Temp_Asientos3f2a9c1b, so concurrent calls are unlikely to collide.
        ' The index reuses the same name.
        Dim guId As String = System.Guid.NewGuid().ToString()
        Dim TEMP As String = "Temp_Asientos" & Mid(guId, 1, 8)
        Dim ixAdc As String = "Temp_Asientos" & Mid(guId, 1, 8)

        Try
            ' These SqlClient connections are opened separately from _Transaccion and use only its
            ' connection string. The helper table is an ordinary named table, created and dropped
            ' outside that transaction.
            Using cnNo As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    Dim sb As New System.Text.StringBuilder("")
                    sb.Append("Create Table " & TEMP & " (") ' Se crea la tabla temporal
                    sb.Append("Emp_Id smallint,")
                    sb.Append("Asiento_Id int,")
                    sb.Append("Cadena_Id smallint,")
                    sb.Append("Suc_Id smallint,")
                    sb.Append("Suc_Nombre varchar(60),")
                    sb.Append("Fecha varchar(10),")
                    ' Column order matters. With no column mappings, SqlBulkCopy maps source
                    ' columns by position, so Tables(0) must supply Emp_Id, Asiento_Id, Cadena_Id,
                    ' Suc_Id, Suc_Nombre, Fecha and Asiento_Tipo in that order, with compatible
                    ' types.
                    sb.Append("Asiento_Tipo varchar(15))")
                    sb.Append("Create NonClustered Index " & ixAdc & " On " + TEMP + " (Emp_Id, Cadena_Id,Suc_id, Asiento_Id) ")
                    Dim cmdNo As New System.Data.SqlClient.SqlCommand(sb.ToString, cnNo)
                    cmdNo.Connection.Open()
                    cmdNo.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using

            Using bulkCopy As System.Data.SqlClient.SqlBulkCopy = New System.Data.SqlClient.SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
                bulkCopy.DestinationTableName = TEMP
                ' The bulk copy timeout is in seconds.
                bulkCopy.BulkCopyTimeout = 30
                Try
                    bulkCopy.WriteToServer(pDsCuentas.Tables(0)) ' Se insertan la información de las cuentas.
                Catch ex2 As Exception
                    Throw New Exception(ex2.Message)
                End Try
            End Using

            ' Splits each line's amount into two columns: a DEB line shows Asiento_Monto under
            ' Débito and 0 under Crédito, and a CRE line the reverse.
            Dim xDebito As New TCase(New TField("B", "Asiento_DEBCRE"), New TValue(0), "[Débito]")
            xDebito.AddWhen(New TValue("DEB"), New TField("B", "Asiento_Monto"))
            Dim xCredito As New TCase(New TField("B", "Asiento_DEBCRE"), New TValue(0), "[Crédito]")
            xCredito.AddWhen(New TValue("CRE"), New TField("B", "Asiento_Monto"))

            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("A", "Asiento_Id", "[Asiento No]"))
                .Selected(New TField("A", "Suc_Nombre", "[Sucursal Nombre]"))
                .Selected(New TField("B", "Consecutivo", "ID"))
                .Selected(New TField("B", "Asiento_Cuenta_ID", "Asiento"))
                .Selected(New TField("B", "Asiento_Documento", "Documento"))
                .Selected(New TField("A", "Fecha", "[Fecha de Mov.]"))
                .Selected(New TField("B", "Asiento_Cuenta_Conta", "Cuenta"))
                .Selected(New TField("B", "Asiento_CC_Conta", "[Centro Costo]"))
                .Selected(xDebito)
                .Selected(xCredito)
                .From(New TFrom(TEMP, "A", True))
                .From(New TFrom("CON_Asiento_Detalle", "B", True))
                ' Joining on all five keys, type included, limits the output to the lines of
                ' exactly the listed entries.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Asiento_Id"), OperadoresFiltros.Igual, New TField("B", "Asiento_Id"))
                .Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TField("B", "Asiento_Tipo"))
                .OrdenBy(New TField("A", "Asiento_Id"), TipoOrden.Ascendente)
            End With

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    ' Known account ids get fixed Spanish labels; any other id is rebuilt piece by
                    ' piece by DescomponerString.
                    For Each dr As DataRow In Qry.Data.Rows
                        Select Case dr("Asiento").ToString
                            Case "APARTADO" : dr("Asiento") = "Apartado"
                            Case "COM_DESC_EXE" : dr("Asiento") = "Compras exentas con descuento"
                            Case "COM_DESC_GRA" : dr("Asiento") = "Compras gravadas con descuento"
                            Case "COM_EXE" : dr("Asiento") = "Compras exentas"
                            Case "COM_GRA" : dr("Asiento") = "Compras gravadas"
                            Case "IMP_VENTAS" : dr("Asiento") = "Imp. de ventas"
                            Case "INV_COSTO" : dr("Asiento") = "Inventario de costo"
                            Case "INV_DESP" : dr("Asiento") = "Inventario despachado"
                            Case "INV_MOV_ID" : dr("Asiento") = "Inventario movimientos"
                            Case "INV_PROD" : dr("Asiento") = "Ajuste de producción"
                            Case "INV_SUC" : dr("Asiento") = "Inventario de sucursal"
                            Case "VEN_DESC_EXE" : dr("Asiento") = "Ventas exentas con descuento"
                            Case "VEN_DESC_GRA" : dr("Asiento") = "Ventas gravadas con descuento"
                            Case "VEN_EFECTIVO" : dr("Asiento") = "Ventas en efectivo"
                            Case "VEN_PUNTOS" : dr("Asiento") = "Ventas en puntos"
                            Case "VEN_MON" : dr("Asiento") = "Ventas en puntos"
                            Case "VEN_NOTA_DEV" : dr("Asiento") = "Nota de devolución"
                            Case "VEN_NOTADEV" : dr("Asiento") = "Nota de devolución"
                            Case "VEN_CUPON" : dr("Asiento") = "Nota en cupones"
                            Case "VEN_GAST_TARJ" : dr("Asiento") = "Gasto de venta con tarjeta"
                            Case "VENGASTTARJ" : dr("Asiento") = "Gasto de venta con tarjeta"
                            Case "VEN_GASTTARJ" : dr("Asiento") = "Gasto de venta con tarjeta"
                            Case "VEN_EXE" : dr("Asiento") = "Ventas exentas"
                            Case "VEN_GRA" : dr("Asiento") = "Ventas gravadas"
                            Case "INV_SUC_COSTOS" : dr("Asiento") = "Inventario de sucursal costos"
                            Case "INV_SUC_RESTA" : dr("Asiento") = "Inventario de sucursal resta"
                            Case "INV_SUC_SUMA" : dr("Asiento") = "Inventario de sucursal suma"
                            Case "VEN_TARJETA" : dr("Asiento") = "Ventas con tarjeta"
                            Case "INV_COSTOS" : dr("Asiento") = "Ajuste de costos"
                            Case "CAN_ANTICIPO" : dr("Asiento") = "Cancelacion de Anticipo"
                            Case "VEN_MONEDERO" : dr("Asiento") = "Ventas Monedero"


                            Case "ACU_MONEDERO" : dr("Asiento") = "Acumula Monedero"
                            Case "GAS_MONEDERO" : dr("Asiento") = "Gasto Monedero"

                            Case "DESC_LABO" : dr("Asiento") = "Descuento Laboratorio"
                            Case "INVALF" : dr("Asiento") = "Inventario Almacén Fiscal"
                            Case "INVTRN" : dr("Asiento") = "Inventario en Tránsito"
                            Case "DANADOS" : dr("Asiento") = "Artículos dañados"
                            Case "DESTRUC" : dr("Asiento") = "Destrucción de artículos"
                            Case "RESERVA" : dr("Asiento") = "Reserva de artículos"
                            Case "SALIDARSRVA" : dr("Asiento") = "Salida de Reserva"
                            Case "INVTRNR" : dr("Asiento") = "Inventario en Tránsito"
                            Case Else
                                dr("Asiento") = DescomponerString(dr("Asiento"))
                        End Select
                    Next
                    Using cnNo As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                        Try
                            Dim sb As New System.Data.SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TEMP & "') Begin Drop Table " + TEMP + " End", cnNo)
                            sb.Connection.Open()
                            sb.ExecuteNonQuery()
                        Catch ex As Exception
                            Throw New Exception(ex.Message)
                        End Try
                    End Using
                    ' Clear runs only after the drop, so if the drop fails the previous _Data is
                    ' kept and the method reports failure.
                    Me.Clear()
                    _Data.Tables.Add(Qry.Data)
                    _MsgError = ""
                    Return True
                Else
                    Using cnNo As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                        Try
                            Dim sb As New System.Data.SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TEMP & "') Begin Drop Table " + TEMP + " End", cnNo)
                            sb.Connection.Open()
                            sb.ExecuteNonQuery()
                        Catch ex As Exception
                            Throw New Exception(ex.Message)
                        End Try
                    End Using
                    ' An empty join returns False without clearing _Data, so callers must check
                    ' the result before reading _Data.
                    Return False
                End If
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
        Catch ex As Exception
            ' This drop also runs when an earlier drop has failed; the If Exists guard makes it do
            ' nothing once the table is gone.
            Using cnNo As New System.Data.SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Dim sb As New System.Data.SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & TEMP & "') Begin Drop Table " + TEMP + " End", cnNo)
                sb.Connection.Open()
                sb.ExecuteNonQuery()
            End Using
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Private Function DescomponerString(pAsiento As String) As String
        Dim xDescripcion As String = ""
        Dim xaDesc As String() = pAsiento.Split("_")
        For Each item In xaDesc
            Select Case item
                Case "INV" : xDescripcion &= " Inv. "
                Case "MOV" : xDescripcion = " Movimientos de " & xDescripcion
                Case "IVA" : xDescripcion &= "Imp. de Ventas aplicado "
                Case "TARJ" : xDescripcion &= "Tarjeta "
                Case "I" : xDescripcion &= "IVA"
                Case Else
                    xDescripcion &= item
            End Select
        Next
        Return xDescripcion
    End Function

    '''<Summary> Devuelve si el asiento actual posee movimientos sin centros de costo
    '''</Summary>
    Public Function Asiento_Tiene_Centros_Vacios() As Boolean
        ' As in Asiento_Tiene_Cuentas_Vacias, a failed query or an exception returns True, so
        ' Enviar_Asiento stops instead of sending.
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("Consecutivo"))
            Qry.From(New TFrom("Con_Asiento_Detalle", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_id))
            Qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Qry.Where(New TField("Asiento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Id))
            Qry.Where(New TField("Asiento_CC_Conta"), OperadoresFiltros.Igual, New TValue(""))

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Asiento_Tiene_Centros_Vacios")
                _MsgError = Qry.MSG_Error
                Return True
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of the table ListKey just loaded, so it depends on ListKey's
    ''' column names, including the alias Tipo.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim xTipo = _Cols.Tipo
        ' Initialize clears _Cols, including the key fields the query just used, before they are
        ' read back from the row.
        _Cols.Initialize()
        Dim row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_id = row.Item("Emp_Id")
        _Cols.Cadena_id = row.Item("Cadena_id")
        _Cols.Suc_id = row.Item("Suc_Id")
        _Cols.Asiento_Id = row.Item("Asiento_Id")
        _Cols.Estado = row.Item("Asiento_Estado")
        _Cols.Usuario_Crea = row.Item("Asiento_Usuario_Crea")
        _Cols.Usuario_Crea_Nombre = row.Item("Usuario_Nombre")
        _Cols.Fecha_Crea = row.Item("Asiento_Fecha_Crea")
        _Cols.Credito_Total = row.Item("Asiento_Credito_Total")
        _Cols.Debito_Total = row.Item("Asiento_Debito_Total")
        _Cols.Diferencia = row.Item("Asiento_Diferencia_Total")
        ' The detail lines are fetched with the raw type code from the row, before _Cols.Tipo is
        ' replaced by a label below. The other keys come from _Cols, which has already been
        ' refilled above.
        _Cols.Detalle.Tables.Add(Llenar_Detalle(row.Item("Tipo")))

        ' Only these codes get a label; for any other code, _Cols.Tipo keeps the value Initialize
        ' gave it. Either way it stops holding the raw code that ListKey and the checks filter on,
        ' so callers that reuse _Cols for another query must set the code again.
        Select Case row.Item("Tipo")
            Case "COM" : _Cols.Tipo = "Compras"
            Case "COM_EXT" : _Cols.Tipo = "Compras Exterior"
            Case "FACT_CON" : _Cols.Tipo = "Facturas Contado"
            Case "FACT_CRE" : _Cols.Tipo = "Facturas Crédito"
            Case "INV_DESP" : _Cols.Tipo = "Inv. Despachos"
            Case "INV_MOV" : _Cols.Tipo = "Inv. Movimientos"
            Case "INV_PROD" : _Cols.Tipo = "Inv. Producción"
            Case "SERV_EXT" : _Cols.Tipo = "Servicio Externo"
        End Select
        row = Nothing
    End Sub

    ''' <summary>
    ''' Always returns 1; this class never computes an identity itself.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Returns the detail lines of the entry whose other keys are in _Cols and whose type is pTipo,
    ''' ordered by document, with debit and credit split into two columns, in a table named Detalle.
    ''' On failure it returns Nothing and sets _MsgError.
    ''' </summary>
    Public Function Llenar_Detalle(pTipo As String) As DataTable
        Try

            Dim xDebito As New TCase(New TField("A", "Asiento_DEBCRE"), New TValue(0), "Débito")
            xDebito.AddWhen(New TValue("DEB"), New TField("A", "Asiento_Monto"))
            Dim xCredito As New TCase(New TField("A", "Asiento_DEBCRE"), New TValue(0), "Crédito")
            xCredito.AddWhen(New TValue("CRE"), New TField("A", "Asiento_Monto"))

            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Consecutivo", "ID"))
            ' Asiento_Cuenta_ID is selected twice: once as Asiento for display and once under its
            ' own name.
            Qry.Selected(New TField("A", "Asiento_Cuenta_ID", "Asiento"))
            Qry.Selected(New TField("A", "Asiento_Documento", "Documento"))
            Qry.Selected(New TDateTOString(New TField("A", "Asiento_Fecha"), FormatoFechas.ddMMYYYY, "Movimiento"))
            Qry.Selected(New TField("A", "Asiento_Cuenta_Conta", "Cuenta"))
            Qry.Selected(New TField("A", "Asiento_CC_Conta", "Centro_Costo"))
            Qry.Selected(New TField("A", "Cadena_ID", "Cadena"))
            Qry.Selected(New TField("A", "Asiento_Tipo", "Tipo"))
            Qry.Selected(New TField("A", "Asiento_ID", "Asiento_ID"))
            Qry.Selected(New TField("A", "Asiento_Cuenta_ID", "Asiento_Cuenta_ID"))
            Qry.Selected(xDebito)
            Qry.Selected(xCredito)

            Qry.From(New TFrom("CON_Asiento_Detalle", "A", True))

            Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_id))
            Qry.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
            Qry.Where(New TField("A", "Asiento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Id))

            Qry.OrdenBy(New TField("A", "Asiento_Documento"), TipoOrden.Ascendente)

            If Qry.Open Then
                Qry.Data.TableName = "Detalle"
                Return Qry.Data
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Llenar_Detalle")
                _MsgError = Qry.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An entry balances only when its stored Asiento_Diferencia_Total is exactly 0, so a
    ''' difference of 0.01 counts as unbalanced. A missing header, a failed query or an exception
    ''' also count as unbalanced, and Enviar_Asiento then marks the entry DE.
    ''' </summary>
    Private Function Asiento_Cuadra() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("Asiento_Diferencia_Total"))
            Qry.From(New TFrom("Con_Asiento_Encabezado", True))
            Qry.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Qry.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_id))
            Qry.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Qry.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Qry.Where(New TField("Asiento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Id))

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    Return Qry.Data.Rows(0).Item("Asiento_Diferencia_Total") = 0
                Else
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Asiento_Cuadra")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes pEstado to the current entry's header, keyed by _Cols. Unlike the other methods, it
    ''' does not log through Save_Msg; a failure only sets _MsgError and returns False.
    ''' </summary>
    Private Function Actualizar_Estado(pEstado As String) As Boolean
        Try
            Dim upd As New TUpdate(_Transaccion.Conexion)
            upd.Table = "Con_Asiento_Encabezado"
            upd.SetValue("Asiento_Estado", New TValue(pEstado))
            upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            upd.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_id))
            upd.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            upd.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            upd.Where(New TField("Asiento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Asiento_Id))
            If upd.Execute Then
                Return True
            Else
                _MsgError = upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class
