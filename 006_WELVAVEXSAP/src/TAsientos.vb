' Reads accounting entries in state "GU" for one company and chain, with their detail lines, into
' records shaped for the SAP interface, and later marks them as sent. List loads the general
' parameters and builds a header query whose Referencia text depends on the configured financial
' interface. For each header it calls List_Detalle to fetch the debit and credit lines, cost
' centres and per-account comments. Results build up in the shared _Cols list, which Col exposes.
' Actualizar_Referencia_SAP must run after List: it walks _Cols and sets each entry to state "EN",
' which keeps it out of later List calls. Errors are logged through Metodos.Save_Msg and kept in
' _MsgError rather than thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES

Public Class TAsientos
    Inherits TManagerTable

    ''' <summary>
    ''' Headers collected by List and later written back by Actualizar_Referencia_SAP. List appends
    ''' to it without clearing it, so a second List call on the same instance adds the same pending
    ''' entries again.
    ''' </summary>
    Private _Cols As New List(Of TRegSAPAsientoEncabezado)

#Region "Constructores"

    ''' <summary>
    ''' The connection goes to the base class; every query below reaches the database through
    ''' Me._Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Returns the list itself, not a copy, so a caller's changes to the records (for example
    ''' Numero_Asiento_SAP) are what Actualizar_Referencia_SAP writes back. Assigning a new list
    ''' replaces what that method will walk.
    ''' </summary>
    Public Property Col() As List(Of TRegSAPAsientoEncabezado)
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As List(Of TRegSAPAsientoEncabezado))
            Me._Cols = value
        End Set
    End Property


#End Region

#Region "Metodos Generador"
    ''' <summary>
    ''' The generic write and key-lookup operations all report False here. The only database write
    ''' this class makes is Actualizar_Referencia_SAP.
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
    Public Overrides Function ListKey() As Boolean
        Return False
    End Function
#End Region

#Region "Método Listar todos los asientos contables enviar al SAP"
    ''' <summary>
    ''' Fills _Cols with headers for Param.Empresa and Param.Cadena. Returns True when the header
    ''' query opens, even if some headers were dropped because their detail could not be read.
    ''' Returns False when the query fails or throws.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            '+++++++++++++++++++++++++++++++++++++++++++
            'Se obtiene el tipo de integración definida
            '+++++++++++++++++++++++++++++++++++++++++++
            Dim loParam As New TParametrosGeneral(Me._Transaccion.Conexion)
            ' The loaded parameters decide the Referencia layout here and are passed to
            ' List_Detalle, so headers and details follow the same interface setting.
            loParam.Load()

            ' Maps each Asiento_Tipo code to a readable label and falls back to "Indefinido". The
            ' codes here should match the IN list in the filter below. A new type added only to
            ' the filter shows as "Indefinido", and one added only here is never selected.
            Dim lcTipoAsientoDef As New TCase(New TField("A", "Asiento_Tipo"), New TValue("Indefinido"))

            lcTipoAsientoDef.AddWhen(New TValue("FACT_CON"), New TValue("Fact. cont"))
            lcTipoAsientoDef.AddWhen(New TValue("INV_SUC"), New TValue("Mov. inventario"))
            lcTipoAsientoDef.AddWhen(New TValue("APART"), New TValue("Apart."))
            lcTipoAsientoDef.AddWhen(New TValue("PAGO_CRE"), New TValue("Pago Crédito"))
            lcTipoAsientoDef.AddWhen(New TValue("FACT_CRE"), New TValue("Fact. cre"))
            lcTipoAsientoDef.AddWhen(New TValue("LINEA"), New TValue("Mov Línea"))
            lcTipoAsientoDef.AddWhen(New TValue("GASTO_INT"), New TValue("Gasto-Interes"))
            lcTipoAsientoDef.AddWhen(New TValue("INCOBRABLE"), New TValue("Incobrable"))
            lcTipoAsientoDef.AddWhen(New TValue("SEI"), New TValue("SEI"))
            lcTipoAsientoDef.AddWhen(New TValue("INGSAL_CAJA"), New TValue("IngSal Caja"))
            lcTipoAsientoDef.AddWhen(New TValue("SERV_EXT"), New TValue("Servicio Externo"))
            lcTipoAsientoDef.AddWhen(New TValue("RET_DIV"), New TValue("Retiro Diversificado"))

            Dim lcDocumento As TConcat
            Dim lcSucursal As TConcat
            Dim lcTipoAsiento As TConcat

            ' The three pieces are always joined as Documento + " " + Sucursal + " " +
            ' TipoAsiento, so each interface only chooses what goes into each piece.
            Select Case loParam.Param.Interfaz_Financiera
                Case TTipoInterfaz.GBO
                    'Debido a que SAP Business no acepta parámetro en el campo Comentario, Referencia y 
                    '   Referencia3, se envia en el campo Referencia el documento,sucursal y tipo de asiento
                    lcDocumento = New TConcat(New TValue("Sucursal:"), New TConvertToString(New TField("C", "Suc_ID")), " ")
                    ' Despite its name, lcSucursal carries the creation date here, formatted with
                    ' style "110". A null date becomes an empty string, so the concatenation is
                    ' not lost.
                    lcSucursal = New TConcat(New TValue("Fecha:"), New TIsNull(New TConvertToString(New TField("A", "Asiento_Fecha_Crea"), "110", ""), New TValue("")), " ")
                    ' GBO example: branch 5, a FACT_CON entry gives "Sucursal: 5 Fecha: <date> -
                    ' Tipo: Fact. cont" (separator spacing as TConcat produces it).
                    lcTipoAsiento = New TConcat(New TValue("- Tipo:"), lcTipoAsientoDef, " ")
                Case TTipoInterfaz.Movex
                    ' Movex example: "Fact. cont," then "<date>," then the branch name, joined by
                    ' spaces, gives "Fact. cont, <date>, <branch name>".
                    lcDocumento = New TConcat(lcTipoAsientoDef, New TValue(","), "")
                    lcSucursal = New TConcat(New TIsNull(New TConvertToString(New TField("A", "Asiento_Fecha_Crea"), "110", ""), New TValue("")), New TValue(","), "")
                    lcTipoAsiento = New TConcat(New TField("C", "Suc_Nombre"), New TValue(""), "")
                Case Else
                    ' With any other interface, every piece is empty, so Referencia ends up
                    ' holding only the separator spaces.
                    lcDocumento = New TConcat(New TValue(""), New TValue(""), " ")
                    lcSucursal = New TConcat(New TValue(""), New TValue(""), " ")
                    lcTipoAsiento = New TConcat(New TValue(""), New TValue(""), " ")
            End Select
            Dim lcDetalle As New TConcat(lcDocumento, lcSucursal, " ")
            Dim lcDescripcino As New TConcat(lcDetalle, lcTipoAsiento, " ")

            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Cadena_id"))
            Sql.Selected(New TField("A", "Suc_Id"))
            Sql.Selected(New TField("A", "Asiento_Tipo"))
            Sql.Selected(New TField("A", "Asiento_Id"))
            Sql.Selected(New TField("A", "Asiento_Fecha_Crea", "Fecha"))
            ' The chain's own entry-type id becomes the SAP type. Its description, cut to 50
            ' characters, becomes the header comment.
            Sql.Selected(New TField("B", "Tipo_Asiento_id", "Tipo_Asiento_SAP"))
            Sql.Selected(New TSubString(New TField("B", "Tipo_Asiento_Descripcion"), 1, 50, "Comentario"))
            ' The description built above is cut to 100 characters, so in GBO mode a long type
            ' label can be shortened at the end.
            Sql.Selected(New TSubString(lcDescripcino, 1, 100, "Referencia"))
            Sql.Selected(New TField("A", "Codigo_Interfaz"))
            ' The branch name is cut to 27 characters. It is later copied into Referencia3.
            Sql.Selected(New TSubString(New TField("C", "Suc_Nombre"), 1, 27, "Suc_Nombre"))

            Sql.Selected(New TField("D", "Codigo_Interfaz", "Moneda_id"))

            ' The four tables are joined only through the Where conditions below. A header without
            ' a matching type row, branch or local-currency row is therefore left out.
            Sql.From(New TFrom("CON_Asiento_Encabezado", "A", True))
            Sql.From(New TFrom("Cadena_Tipo_Asientos", "B", True))
            Sql.From(New TFrom("Sucursal", "C", True))
            Sql.From(New TFrom("Moneda", "D", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TField("B", "Cadena_id"))
            Sql.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TField("B", "Tipo_Asiento_Def"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))
            ' Only entries in state "GU" are read. Actualizar_Referencia_SAP moves them to "EN",
            ' which removes them from the next run.
            Sql.Where(New TField("A", "Asiento_Estado"), OperadoresFiltros.Igual, New TValue("GU"))
            Sql.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.En, New TConjunto("'FACT_CON', 'INV_SUC', 'APART','PAGO_CRE','FACT_CRE','LINEA','GASTO_INT','INCOBRABLE','SEI','INGSAL_CAJA','SERV_EXT','RET_DIV'"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            ' The currency join uses only the company and the local-currency flag. If a company
            ' had more than one currency flagged as local, each header would come back once per
            ' such currency.
            Sql.Where(New TField("D", "Moneda_Local"), OperadoresFiltros.Igual, New TValue(True))


            If Sql.Open() Then
                ' Set here and set again after the loop, because each List_Detalle call overwrites
                ' _Eof and _MsgError with the state of its own detail query.
                Me._Eof = Sql.RowCount <= 0
                Me._MsgError = ""
                For Each Row As System.Data.DataRow In Sql.Data.Rows
                    Dim Reg As New TRegSAPAsientoEncabezado
                    Reg.Emp_id = Row.Item("Emp_id")
                    Reg.Cadena_id = Row.Item("Cadena_id")
                    Reg.Suc_id = Row.Item("Suc_id")
                    Reg.Asiento_Tipo = Row.Item("Asiento_Tipo")
                    Reg.Asiento_Id = Row.Item("Asiento_Id")
                    Reg.Fecha = Row.Item("Fecha")
                    Reg.Tipo_Asiento_SAP = Row.Item("Tipo_Asiento_SAP")
                    Reg.Comentario = Row.Item("Comentario")
                    Reg.Referencia = Row.Item("Referencia")
                    ' Referencia2 is the fixed prefix "LDCOM-" plus the entry id, for example
                    ' Asiento_Id 1234 gives "LDCOM-1234".
                    Reg.Referencia2 = "LDCOM-" & Row.Item("Asiento_Id").ToString
                    Reg.Referencia3 = Row.Item("Suc_Nombre").ToString
                    Reg.Moneda_id = Row.Item("Moneda_id").ToString
                    ' Starts as whatever Codigo_Interfaz the entry already holds.
                    ' Actualizar_Referencia_SAP writes this value back.
                    Reg.Numero_Asiento_SAP = Row.Item("Codigo_Interfaz")
                    'Se obtiene el detalle del asiento contable
                    Reg.Detalle = Me.List_Detalle(Reg, loParam)
                    ' List_Detalle returns Nothing only when its query fails or throws, and such a
                    ' header is skipped. A header with no matching detail rows gets an empty list
                    ' and is still added. After a skip, _MsgError may still hold that detail error
                    ' even though List returns True.
                    If Not IsNothing(Reg.Detalle) Then
                        _Cols.Add(Reg)
                    End If
                Next
                Me._Eof = Sql.RowCount <= 0
                Return True
            Else
                ' The query error is logged under the tag "List" and kept in _MsgError for the
                ' caller.
                Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Any exception, including one raised while copying row values, ends the whole
            ' listing. Headers already added stay in _Cols.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the detail lines of one header, matched on company, chain, branch, type and entry id.
    ''' Returns the list, possibly empty, or Nothing when the query fails or an exception occurs.
    ''' List treats Nothing as a reason to drop the header.
    ''' </summary>
    Public Function List_Detalle(ByVal pEncabezado As TRegSAPAsientoEncabezado, ByVal pParametro As TParametrosGeneral) As List(Of TRegSAPAsientoDetalle)
        Try
            'Se verifica si la tienda esta en el modelo de centros de costos para los gastos administrativos.
            '   Si es así, se busca su definición en la tabla Cen_Costo.   
            Dim loCentroCosto As TCentroCosto = TCentroCosto.RetornaCentroCostos(Me._Transaccion, _
                                                                                 pEncabezado.Emp_id, _
                                                                                 pEncabezado.Suc_id, _
                                                                                 pEncabezado.Cadena_id)

            ' Splits the single amount column by the DEB/CRE flag. For example, a DEB line of 150
            ' gives Debito 150 and Credito 0, and a CRE line gives the reverse. Any other flag
            ' gives 0 in both.
            Dim lcDebito As New TCase(New TField("A", "Asiento_DEBCRE"), New TValue(0), "Debito")

            lcDebito.AddWhen(New TValue("DEB"), New TField("A", "Asiento_Monto"))
            Dim lcCredito As New TCase(New TField("A", "Asiento_DEBCRE"), New TValue(0), "Credito")
            lcCredito.AddWhen(New TValue("CRE"), New TField("A", "Asiento_Monto"))

            ' A searched condition list, aliased Referencia2. The first account-code fragment
            ' contained in Asiento_Cuenta_Id wins, and with no match the account code itself is
            ' used. Order matters: "COMISIONTARJ" is tested before "TARJ", so a card-fee account
            ' gets "Comisión de tarjetas" and not "Tarjetas". Likewise "GASTO" comes after the
            ' more specific GASTO fragments, so only otherwise unmatched GASTO accounts read
            ' "Gasto por Incobrable".
            Dim lcComentario As New TCase(New TField(""), New TField("A", "Asiento_Cuenta_Id"), "Referencia2")
            lcComentario.AddWhen(New TCharIndex("GASTO_ADMINTD", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ingreso por Gastos Administrativo"))
            lcComentario.AddWhen(New TCharIndex("GASTO_OTROSTD", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ingreso Otros"))
            lcComentario.AddWhen(New TCharIndex("ING_INTERESESTD", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ingreso por Intereses"))
            lcComentario.AddWhen(New TCharIndex("INTERESMORATD", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ingreso por Intereses de Mora"))
            lcComentario.AddWhen(New TCharIndex("CXC", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("CXC"))
            lcComentario.AddWhen(New TCharIndex("APARTADO", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Anticipo de clientes"))
            lcComentario.AddWhen(New TCharIndex("COM_DESC_EXE", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Desc compras (Exento)"))
            lcComentario.AddWhen(New TCharIndex("COM_DESC_GRA", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Desc compras (Gravado)"))
            lcComentario.AddWhen(New TCharIndex("COM_EXE", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Compras (Exentas)"))
            lcComentario.AddWhen(New TCharIndex("COM_GRA", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Compras (Gravadas)"))
            lcComentario.AddWhen(New TCharIndex("INV_COSTO", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Costo Mercadería"))
            lcComentario.AddWhen(New TCharIndex("INV_MOV", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ajuste de Inventario"))
            lcComentario.AddWhen(New TCharIndex("INV_PROD", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ajuste de producción"))
            lcComentario.AddWhen(New TCharIndex("INV_SUC", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Inventario (Costo)"))
            lcComentario.AddWhen(New TCharIndex("SERV", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Servicios"))
            lcComentario.AddWhen(New TCharIndex("VEN_DESC_EXE", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Desc Ventas(Exento)"))
            lcComentario.AddWhen(New TCharIndex("VEN_DESC_GRA", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Desc Ventas(Gravada)"))
            lcComentario.AddWhen(New TCharIndex("VEN_EFECTIVO", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Efectivo"))
            lcComentario.AddWhen(New TCharIndex("VEN_CHEQUES", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Cheques"))
            lcComentario.AddWhen(New TCharIndex("VEN_EXE", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ventas (Exentas)"))
            lcComentario.AddWhen(New TCharIndex("VEN_GRA", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ventas (Gravadas)"))
            lcComentario.AddWhen(New TCharIndex("VEN_CUPON", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Cupones"))
            lcComentario.AddWhen(New TCharIndex("COMISIONTARJ", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Comisión de tarjetas"))
            lcComentario.AddWhen(New TCharIndex("VEN_GAST_T", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Comisión de tarjetas"))
            lcComentario.AddWhen(New TCharIndex("RETENCION", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Retención de tarjetas"))
            lcComentario.AddWhen(New TCharIndex("TARJ", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Tarjetas"))
            lcComentario.AddWhen(New TCharIndex("VEN_NOTA_DEV", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Notas de Dev"))
            lcComentario.AddWhen(New TCharIndex("VEN_PUNTOS", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Puntos"))
            lcComentario.AddWhen(New TCharIndex("IMP_VEN_", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Impuesto de Ventas"))
            lcComentario.AddWhen(New TCharIndex("PRESTAMOXCOB", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Préstamo por Cobrar"))
            lcComentario.AddWhen(New TCharIndex("PRESTAMOXC_INT", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Préstamo por Cobrar Intereses"))
            lcComentario.AddWhen(New TCharIndex("INTERESDIFERIDO", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ingreso por Intereses Diferido"))
            lcComentario.AddWhen(New TCharIndex("ING_INTERESES", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ingreso por Intereses"))
            lcComentario.AddWhen(New TCharIndex("ING_GASTO_ADMIN", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ingreso x Gastos Administrativos"))
            lcComentario.AddWhen(New TCharIndex("GASTO", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Gasto por Incobrable"))
            lcComentario.AddWhen(New TCharIndex("INTDIFERIDO", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Ingreso x Intereses Diferido"))
            lcComentario.AddWhen(New TCharIndex("VEN_RET_DIV", New TField("A", "Asiento_Cuenta_Id")), OperadoresFiltros.Diferente, New TValue(0), New TValue("Retiro Diversificado"))

            'Retorna el detalle de cada asiento contable
            Dim lcCol As New List(Of TRegSAPAsientoDetalle)
            ' Every branch below must produce the columns Comentario, Referencia, Referencia2 and
            ' Referencia3. The loop reads all four by name and would throw if one were missing.
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("B", "ID", "Cuenta"))
            Sql.Selected(lcDebito)
            Sql.Selected(lcCredito)

            Select Case pParametro.Param.Interfaz_Financiera
                ' For GBO, the document number fills both Comentario and Referencia, Documento_id
                ' goes to Referencia3, and the account comment goes to Referencia2.
                Case TTipoInterfaz.GBO
                    'Dado que SAP Business no acepta parámetro en el campo Comentario, se concatena con referencia
                    '   y utliza la referencia3 para enviar la sucursal
                    Sql.Selected(New TField("A", "Asiento_Documento", "Comentario"))
                    Sql.Selected(New TField("A", "Asiento_Documento", "Referencia"))
                    Sql.Selected(New TField("A", "Documento_id", "Referencia3"))
                    Sql.Selected(lcComentario)
                ' For Movex, Referencia holds the closing id and Referencia3 the entry id instead.
                Case TTipoInterfaz.Movex
                    Sql.Selected(New TField("A", "Asiento_Documento", "Comentario"))
                    Sql.Selected(New TField("A", "Asiento_Cierre_id", "Referencia"))
                    Sql.Selected(New TField("A", "Asiento_Id", "Referencia3"))
                    Sql.Selected(lcComentario)
                ' Other interfaces select empty strings in place of all four texts, so the account
                ' comment is not built.
                Case Else
                    Sql.Selected(New TValue("", "Comentario"))
                    Sql.Selected(New TValue("", "Referencia"))
                    Sql.Selected(New TValue("", "Referencia2"))
                    Sql.Selected(New TValue("", "Referencia3"))
            End Select

            ' The detail is joined to the SAP catalog on company, chain and account, and the
            ' catalog ID is returned as Cuenta. A detail line whose account has no catalog entry
            ' does not appear in the result.
            Sql.From(New TFrom("SAP_Catalogo", "B", True))
            Sql.From(New TFrom("CON_Asiento_Detalle", "A", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Emp_id))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Cadena_id))
            Sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Suc_id))
            Sql.Where(New TField("A", "Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(pEncabezado.Asiento_Tipo))
            Sql.Where(New TField("A", "Asiento_Id"), OperadoresFiltros.Igual, New TValue(pEncabezado.Asiento_Id))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            Sql.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TField("B", "Cadena_id"))
            Sql.Where(New TField("A", "Asiento_Cuenta_Conta"), OperadoresFiltros.Igual, New TField("B", "Cuenta"))

            If Sql.Open Then
                Me._Eof = Sql.RowCount <= 0
                Me._MsgError = ""
                For Each Row As System.Data.DataRow In Sql.Data.Rows
                    Dim Reg As New TRegSAPAsientoDetalle
                    Reg.Cuenta = Row.Item("Cuenta")
                    ' The same cost centres, looked up once per header for its company, branch and
                    ' chain, are copied onto every line. An exception from that lookup or from
                    ' these reads is caught below and makes the method return Nothing.
                    Reg.CentroCosto = loCentroCosto.CentroCosto
                    Reg.CentroCosto2 = loCentroCosto.CentroCosto2
                    Reg.CentroCosto3 = loCentroCosto.CentroCosto3
                    Reg.CentroCosto4 = loCentroCosto.CentroCosto4
                    Reg.CentroCosto5 = loCentroCosto.CentroCosto5
                    Reg.Debito = Row.Item("Debito")
                    Reg.Credito = Row.Item("Credito")
                    Reg.Comentario = Row.Item("Comentario")
                    Reg.Referencia = Row.Item("Referencia")
                    Reg.Referencia2 = Row.Item("Referencia2")
                    Reg.Referencia3 = Row.Item("Referencia3")
                    lcCol.Add(Reg)
                Next
                Return lcCol
            Else
                ' Logged under the same "List" tag as header errors. Nothing is returned so that
                ' List drops this header.
                Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                Me._MsgError = Sql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes back every record in _Cols, so it must follow List. Each entry is set to state "EN"
    ''' with its Numero_Asiento_SAP as Codigo_Interfaz, the database current time as send date and a
    ''' fixed user value of 3. Returns True only if every update succeeded. An empty _Cols returns
    ''' True without touching the database.
    ''' </summary>
    Public Function Actualizar_Referencia_SAP() As Boolean
        Try
            Dim Sql As New TUpdate(Me._Transaccion.Conexion)
            Dim lbTodoOk As Boolean = True

            For Each reg In Me._Cols
                ' The single TUpdate object is reused for every entry, so it is cleared first.
                ' Each update then carries only this entry's values and key.
                Sql.Clear()
                Sql.Table = "CON_Asiento_Encabezado"
                Sql.SetValue("Asiento_Estado", New TValue("EN"))
                Sql.SetValue("Codigo_Interfaz", New TValue(reg.Numero_Asiento_SAP))
                Sql.SetValue("Asiento_Fecha_Envia", New TGetDate())
                Sql.SetValue("Asiento_Usuario_Envia", New TValue(3))

                ' The five key fields identify exactly one header, the same ones List_Detalle used
                ' to read its lines.
                Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(reg.Emp_id))
                Sql.Where(New TField("Cadena_id"), OperadoresFiltros.Igual, New TValue(reg.Cadena_id))
                Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(reg.Suc_id))
                Sql.Where(New TField("Asiento_Tipo"), OperadoresFiltros.Igual, New TValue(reg.Asiento_Tipo))
                Sql.Where(New TField("Asiento_Id"), OperadoresFiltros.Igual, New TValue(reg.Asiento_Id))

                ' A failed update is logged and the loop goes on. The function then returns False,
                ' and _MsgError keeps only the last failure.
                If Not Sql.Execute Then
                    Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                    Me._MsgError = Sql.MSG_Error
                    lbTodoOk = False
                End If

            Next

            Return lbTodoOk
        Catch ex As Exception
            ' An exception stops the loop. Updates already executed are not undone here.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


#Region "Eventos"
    ''' <summary>
    ''' Rows are turned into records inside List and List_Detalle, so this hook has nothing to do.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub
    ''' <summary>
    ''' Always returns 1. This class inserts nothing, so no identity is generated.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#End Region


End Class
