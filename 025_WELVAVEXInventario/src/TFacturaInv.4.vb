' Builds the data behind a credit-note reprint. Two queries with the same column list, one over
' the ticket header and detail tables and one over the invoice header and detail tables, are
' combined by a TUnion and filtered to the single document keyed by pParam. The rows are added to
' _Data as the table "Detalle". Each row whose affected-document folio is short then gets its
' label rebuilt from a lookup in the invoice header, or else the ticket header. Services and taxes
' are loaded last, trying the ticket source first and the invoice source when the first reports
' "No hay datos"; failures are left in _MsgError and return False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports WELVAVEX.Seguridad
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TFacturaInv
    Inherits TManagerTable

#Region "Functions/Void"

    ''' <summary>
    ''' pParam supplies the five-part key (Empresa, Sucursal, Caja, TipoElemento, Id) used on the A
    ''' table of both queries. The result is True only when the union returns at least one row and
    ''' the service and tax loads each either succeed or report "No hay datos" from both of their
    ''' sources. Every other outcome sets _MsgError and returns False.
    ''' </summary>
    Public Function Imprimir_Nota_Credito(ByVal pParam As ParamFilter) As Boolean
        ' Holds the success-path return value; the code below only reads it, at the If and at the
        ' final Return.
        Dim Continuar As Boolean = True
        Try
            'Encabezado Nota de Credito
            Dim Case_Tipo_Cedula As New TCase(New TField("C", "Suc_Tipo"), New TField("D", "Emp_Cedula"), "Suc_Cedula_Juridica")
            Case_Tipo_Cedula.AddWhen(New TValue(2), New TField("C", "Suc_Regimen_Cedula_Juridica"))

            ' Per-line tax marker: a detail with Detalle_Impuesto_Monto 0 yields an empty string
            ' and any other amount, e.g. 13.5, yields "*".
            Dim Case_Total_Impuesto As New TCase(New TField("B", "Detalle_Impuesto_Monto"), New TValue("*"), "Impuesto")
            Case_Total_Impuesto.AddWhen(New TValue(0), New TValue(""))

            ' Same scheme for expenses: Detalle_Gasto_Monto 0 gives "" and any other amount gives
            ' "g".
            Dim Case_Total_Gasto As New TCase(New TField("B", "Detalle_Gasto_Monto"), New TValue("g"), "Gasto")
            Case_Total_Gasto.AddWhen(New TValue(0), New TValue(""))

            ' Labels the affected document's payment type: TipoDoc_Factura 1 becomes "CONTADO" and
            ' any other value becomes "CREDITO".
            Dim Case_Factura As New TCase(New TField("G", "TipoDoc_Factura"), New TValue("CREDITO"), "Tipo_Factura")
            Case_Factura.AddWhen(New TValue(1), New TValue("CONTADO"))


            ' The union and both queries run on the current transaction's connection. The two
            ' queries are combined column by column, so any column added to one must be added to
            ' the other in the same position.
            Dim Union As New TUnion(_Transaccion.Conexion)
            Dim Select_Encabezado As New TQuery(_Transaccion.Conexion)
            Dim Select_Encabezado_Credito As New TQuery(_Transaccion.Conexion)
            Select_Encabezado.Selected(New TField("A", "Emp_Id"))
            Select_Encabezado.Selected(New TField("D", "Emp_Nombre"))
            Select_Encabezado.Selected(New TField("A", "Suc_Id"))
            Select_Encabezado.Selected(New TField("C", "Suc_Nombre"))
            Select_Encabezado.Selected(New TField("C", "Suc_Telefono"))
            Select_Encabezado.Selected(New TField("C", "Suc_Direccion"))
            Select_Encabezado.Selected(New TField("C", "Suc_Fax"))
            ' A constant empty column keeps Suc_Apartado present in the result even though no
            ' table supplies it.
            Select_Encabezado.Selected(New TValue("", "Suc_Apartado"))
            Select_Encabezado.Selected(Case_Tipo_Cedula)
            ' Here the alias is written inside the field string ("Factura_Fecha Fecha_Documento")
            ' instead of being passed as a separate argument; the column comes out named
            ' Fecha_Documento either way.
            Select_Encabezado.Selected(New TField("A", "Factura_Fecha Fecha_Documento"))
            Select_Encabezado.Selected(Case_Factura)
            Select_Encabezado.Selected(New TValue("NOTA DE CREDITO", "Tipo_Documento"))
            Select_Encabezado.Selected(New TField("A", "Cliente_Id"))
            Select_Encabezado.Selected(New TField("E", "Cliente_Cedula"))
            Select_Encabezado.Selected(New TField("A", "Factura_Cliente", "Cliente_Nombre"))
            Select_Encabezado.Selected(New TField("E", "Cliente_Telefono"))
            Select_Encabezado.Selected(New TField("E", "Cliente_Fax"))
            Select_Encabezado.Selected(New TField("A", "Usuario_Id"))
            Select_Encabezado.Selected(New TField("F", "Usuario_Nombre"))
            ' Display number built from the caller's branch and cash register plus the stored id.
            ' For example, Sucursal 1, Caja 2 and Factura_Id 345 give "1-2" joined with "345" by
            ' "-", i.e. "1-2-345".
            Select_Encabezado.Selected(New TConcat(New TValue(pParam.Sucursal & "-" & pParam.Caja), New TCast(New TField("A", "Factura_Id"), TypeField.Varchar), "Factura_Id", "-"))
            Select_Encabezado.Selected(New TField("G", "Devolucion_Id"))
            ' The affected document's id, aliased Suc_Factura_Id. Together with TipoDoc_Factura,
            ' Suc_Factura and Caja_Factura it forms the key used by the per-row lookup further
            ' down.
            Select_Encabezado.Selected(New TField("G", "Factura_id", "Suc_Factura_Id"))
            Select_Encabezado.Selected(New TField("G", "TipoDoc_Factura"))
            Select_Encabezado.Selected(New TField("G", "Suc_Factura"))
            Select_Encabezado.Selected(New TField("G", "Caja_Factura"))
            ' A null folio becomes "", so the length test in the row loop treats it as short.
            Select_Encabezado.Selected(New TIsNull(New TField("G", "Factura_Folio_Electronico"), New TValue(""), "Factura_Folio_Electronico"))
            ' A null consecutive type is reported as "CO", matching the default used in the label
            ' expression on the next line.
            Select_Encabezado.Selected(New TIsNull(New TField("G", "Factura_SubDoc_Tipo_Consecutivo"), New TValue("CO"), "Factura_SubDoc_Tipo_Consecutivo"))
            ' Raw SQL text, so it depends on the G alias staying "Factura_Devolucion". Type "TQ"
            ' with folio X gives "Tiquete Electrónico: X", "FA" gives "Factura Electrónica: X",
            ' "CO" or null gives "Contingencia", and "" gives "Factura General". Any other code
            ' matches no WHEN and yields NULL.
            Select_Encabezado.Selected(New TField("Case isnull(G.Factura_SubDoc_Tipo_Consecutivo,'CO') WHEN 'CO' THEN 'Contingencia' WHEN 'TQ' THEN 'Tiquete Electrónico: ' + isnull(G.Factura_Folio_Electronico,'') WHEN 'FA' THEN 'Factura Electrónica: ' + isnull(G.Factura_Folio_Electronico,'') WHEN '' THEN 'Factura General' END Factura_Electronica_Devolucion "))

            'Detalles Nota de Credito
            Select_Encabezado.Selected(New TField("B", "Detalle_Cantidad Unidades_Totales"))
            ' Starts as the subdocument name; the row loop overwrites it with "CONTINGENCIA" when
            ' the note's own folio is short.
            Select_Encabezado.Selected(New TField("I", "SubDoc_Nombre", "Observaciones"))
            ' Each of these five total columns carries the same A.Factura_Total value, only under
            ' a different alias.
            Select_Encabezado.Selected(New TField("A", "Factura_Total", "Descuento_Total"))
            Select_Encabezado.Selected(New TField("A", "Factura_Total", "Impuesto_Total"))
            Select_Encabezado.Selected(New TField("A", "Factura_Total", "Gasto_Total"))
            Select_Encabezado.Selected(New TField("A", "Factura_Total", "Subtotal"))
            Select_Encabezado.Selected(New TField("A", "Factura_Total", "Total"))
            ' The note's own electronic data; Folio_Electronico is what the row loop tests to
            ' decide whether to mark the row as contingency.
            Select_Encabezado.Selected(New TField("A", "Factura_Clave_Numerica"))
            Select_Encabezado.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            Select_Encabezado.Selected(New TField("A", "Factura_Folio_Electronico", "Folio_Electronico"))

            'Detalles Nota de Credito
            Select_Encabezado.Selected(New TField("B", "Articulo_Id"))
            Select_Encabezado.Selected(New TField("H", "Articulo_Nombre"))
            ' Detalle_Cantidad is selected twice, under Unidades_Totales above and Cantidad here,
            ' so each line carries its quantity in both columns.
            Select_Encabezado.Selected(New TField("B", "Detalle_Cantidad Cantidad"))
            Select_Encabezado.Selected(New TField("B", "Detalle_Precio_Unitario Unitario"))
            Select_Encabezado.Selected(New TField("B", "Detalle_Total", "Total_Linea"))
            Select_Encabezado.Selected(Case_Total_Impuesto)
            Select_Encabezado.Selected(Case_Total_Gasto)
            Select_Encabezado.Selected(New TField("A", "Factura_Gravado_Bruto", "Factura_Gravado_Bruto"))
            Select_Encabezado.Selected(New TField("A", "Factura_Exento_Bruto", "Factura_Exento_Bruto"))

            'Encabezado Devolucion
            Select_Encabezado.From(New TFrom("Ticket_Encabezado", "A", True))
            Select_Encabezado.From(New TFrom("Ticket_Detalle", "B", True))
            Select_Encabezado.From(New TFrom("Sucursal", "C", True))
            Select_Encabezado.From(New TFrom("Empresa", "D", True))
            Select_Encabezado.From(New TFrom("Cliente", "E", True))
            Select_Encabezado.From(New TFrom("Seg_Usuario", "F", True))
            Select_Encabezado.From(New TFrom("Factura_Devolucion", "G", True))
            Select_Encabezado.From(New TFrom("Articulo_Info", "H", True))
            Select_Encabezado.From(New TFrom("Subdocumento", "I", True))
            ' Restricts the ticket query to the single document the caller asked for.
            Select_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            Select_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            Select_Encabezado.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            Select_Encabezado.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
            Select_Encabezado.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pParam.Id))
            ' Detail lines are tied to the header on all five key columns, so each header row
            ' multiplies into one row per detail line.
            Select_Encabezado.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Select_Encabezado.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            Select_Encabezado.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            Select_Encabezado.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
            Select_Encabezado.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Select_Encabezado.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado.Where(New TField("E", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            Select_Encabezado.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            Select_Encabezado.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado.Where(New TField("G", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            Select_Encabezado.Where(New TField("G", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Select_Encabezado.Where(New TField("G", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            ' The return record is found by matching its Devolucion_Id to this note's id within
            ' the same company, document type, branch and register.
            Select_Encabezado.Where(New TField("G", "Devolucion_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
            Select_Encabezado.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado.Where(New TField("H", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Select_Encabezado.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The subdocument lookup is limited to the fixed Doc_Id 3 as well as to the note's own
            ' SubDoc_id.
            Select_Encabezado.Where(New TField("I", "Doc_Id"), OperadoresFiltros.Igual, New TValue(3))
            Select_Encabezado.Where(New TField("I", "Subdoc_Id"), OperadoresFiltros.Igual, New TField("A", "SubDoc_id"))

            'Encabezado Factura de Credito
            Select_Encabezado_Credito.Selected(New TField("A", "Emp_Id"))
            Select_Encabezado_Credito.Selected(New TField("D", "Emp_Nombre"))
            Select_Encabezado_Credito.Selected(New TField("A", "Suc_Id"))
            Select_Encabezado_Credito.Selected(New TField("C", "Suc_Nombre"))
            Select_Encabezado_Credito.Selected(New TField("C", "Suc_Telefono"))
            Select_Encabezado_Credito.Selected(New TField("C", "Suc_Direccion"))
            Select_Encabezado_Credito.Selected(New TField("C", "Suc_Fax"))
            Select_Encabezado_Credito.Selected(New TValue("", "Suc_Apartado"))
            Select_Encabezado_Credito.Selected(Case_Tipo_Cedula)
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Fecha Fecha_Documento"))
            Select_Encabezado_Credito.Selected(Case_Factura)
            Select_Encabezado_Credito.Selected(New TValue("NOTA DE CREDITO", "Tipo_Documento"))
            Select_Encabezado_Credito.Selected(New TField("A", "Cliente_Id"))
            Select_Encabezado_Credito.Selected(New TField("E", "Cliente_Cedula"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Cliente", "Cliente_Nombre"))
            Select_Encabezado_Credito.Selected(New TField("E", "Cliente_Telefono"))
            Select_Encabezado_Credito.Selected(New TField("E", "Cliente_Fax"))
            Select_Encabezado_Credito.Selected(New TField("A", "Usuario_Id"))
            Select_Encabezado_Credito.Selected(New TField("F", "Usuario_Nombre"))
            Select_Encabezado_Credito.Selected(New TConcat(New TValue(pParam.Sucursal & "-" & pParam.Caja), New TCast(New TField("A", "Factura_Id"), TypeField.Varchar), "Factura_Id", "-"))
            Select_Encabezado_Credito.Selected(New TField("G", "Devolucion_Id"))
            Select_Encabezado_Credito.Selected(New TField("G", "Factura_id", "Suc_Factura_Id"))
            Select_Encabezado_Credito.Selected(New TField("G", "TipoDoc_Factura"))
            Select_Encabezado_Credito.Selected(New TField("G", "Suc_Factura"))
            Select_Encabezado_Credito.Selected(New TField("G", "Caja_Factura"))
            Select_Encabezado_Credito.Selected(New TIsNull(New TField("G", "Factura_Folio_Electronico"), New TValue(""), "Factura_Folio_Electronico"))
            Select_Encabezado_Credito.Selected(New TIsNull(New TField("G", "Factura_SubDoc_Tipo_Consecutivo"), New TValue("CO"), "Factura_SubDoc_Tipo_Consecutivo"))
            Select_Encabezado_Credito.Selected(New TField("Case isnull(G.Factura_SubDoc_Tipo_Consecutivo,'CO') WHEN 'CO' THEN 'Contingencia' WHEN 'TQ' THEN 'Tiquete Electrónico: ' + isnull(G.Factura_Folio_Electronico,'') WHEN 'FA' THEN 'Factura Electrónica: ' + isnull(G.Factura_Folio_Electronico,'') WHEN '' THEN 'Factura General' END Factura_Electronica_Devolucion "))

            'Detalles Nota de Credito
            Select_Encabezado_Credito.Selected(New TField("B", "Detalle_Cantidad Unidades_Totales"))
            Select_Encabezado_Credito.Selected(New TField("I", "SubDoc_Nombre", "Observaciones"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Total", "Descuento_Total"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Total", "Impuesto_Total"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Total", "Gasto_Total"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Total", "Subtotal"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Total", "Total"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Clave_Numerica"))
            Select_Encabezado_Credito.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Folio_Electronico", "Folio_Electronico"))

            'Detalles Nota de Credito
            Select_Encabezado_Credito.Selected(New TField("B", "Articulo_Id"))
            Select_Encabezado_Credito.Selected(New TField("H", "Articulo_Nombre"))
            Select_Encabezado_Credito.Selected(New TField("B", "Detalle_Cantidad Cantidad"))
            Select_Encabezado_Credito.Selected(New TField("B", "Detalle_Precio_Unitario Unitario"))
            Select_Encabezado_Credito.Selected(New TField("B", "Detalle_Total", "Total_Linea"))
            Select_Encabezado_Credito.Selected(Case_Total_Impuesto)
            Select_Encabezado_Credito.Selected(Case_Total_Gasto)
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Gravado_Bruto", "Factura_Gravado_Bruto"))
            Select_Encabezado_Credito.Selected(New TField("A", "Factura_Exento_Bruto", "Factura_Exento_Bruto"))

            'Encabezado Devolucion
            Select_Encabezado_Credito.From(New TFrom("Factura_Encabezado", "A", True))
            Select_Encabezado_Credito.From(New TFrom("Factura_Detalle", "B", True))
            Select_Encabezado_Credito.From(New TFrom("Sucursal", "C", True))
            Select_Encabezado_Credito.From(New TFrom("Empresa", "D", True))
            Select_Encabezado_Credito.From(New TFrom("Cliente", "E", True))
            Select_Encabezado_Credito.From(New TFrom("Seg_Usuario", "F", True))
            Select_Encabezado_Credito.From(New TFrom("Factura_Devolucion", "G", True))
            Select_Encabezado_Credito.From(New TFrom("Articulo_Info", "H", True))
            Select_Encabezado_Credito.From(New TFrom("Subdocumento", "I", True))
            Select_Encabezado_Credito.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            Select_Encabezado_Credito.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            Select_Encabezado_Credito.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            Select_Encabezado_Credito.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
            Select_Encabezado_Credito.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pParam.Id))
            Select_Encabezado_Credito.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado_Credito.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Select_Encabezado_Credito.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            Select_Encabezado_Credito.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            Select_Encabezado_Credito.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
            Select_Encabezado_Credito.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado_Credito.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Select_Encabezado_Credito.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado_Credito.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado_Credito.Where(New TField("E", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            Select_Encabezado_Credito.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            Select_Encabezado_Credito.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado_Credito.Where(New TField("G", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            Select_Encabezado_Credito.Where(New TField("G", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Select_Encabezado_Credito.Where(New TField("G", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            Select_Encabezado_Credito.Where(New TField("G", "Devolucion_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
            Select_Encabezado_Credito.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado_Credito.Where(New TField("H", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Select_Encabezado_Credito.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Select_Encabezado_Credito.Where(New TField("I", "Doc_Id"), OperadoresFiltros.Igual, New TValue(3))
            Select_Encabezado_Credito.Where(New TField("I", "Subdoc_Id"), OperadoresFiltros.Igual, New TField("A", "SubDoc_id"))

            ' The ticket query is added first, the invoice query second.
            Union.AddSql(Select_Encabezado)
            Union.AddSql(Select_Encabezado_Credito)

            ' Open runs the combined statement; a False result goes to the error branch that logs
            ' Union.MSG_Error.
            If Union.Open Then
                If Union.RowCount > 0 Then
                    ' The result is named "Detalle" and appended to the shared _Data set.
                    Union.Data.TableName = "Detalle"
                    _Data.Tables.Add(Union.Data)

                    ' Tables(0) is the table just added only when _Data held no table before this
                    ' call.
                    For Each Fila As DataRow In _Data.Tables(0).Rows
                        ' A folio under 20 characters, including an empty or null one (both become
                        ' "" via ToString), marks the row as contingency. For example, an empty
                        ' folio gives length 0, so Observaciones becomes "CONTINGENCIA".
                        If Fila("Folio_Electronico").ToString.Length < 20 Then
                            Fila("Observaciones") = "CONTINGENCIA"
                        End If

                        'CONTINGENCIA DOCUMENTO AFECTADO NC
                        If Fila("Factura_Folio_Electronico").ToString.Length < 20 Then

                            ' A fresh query per row searches the affected document in the invoice
                            ' header using the keys from G. The label produced by the SQL CASE is
                            ' replaced only if that lookup finds the document.
                            Dim Documento_Afectado_Contingencia As New TQuery(_Transaccion.Conexion)
                            Documento_Afectado_Contingencia.Selected(New TField("A", "Factura_Folio_Electronico"))
                            Documento_Afectado_Contingencia.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
                            Documento_Afectado_Contingencia.From(New TFrom("Factura_Encabezado", "A", True))
                            Documento_Afectado_Contingencia.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Fila("Emp_Id")))
                            Documento_Afectado_Contingencia.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Fila("TipoDoc_Factura")))
                            Documento_Afectado_Contingencia.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_Factura")))
                            Documento_Afectado_Contingencia.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Fila("Caja_Factura")))
                            Documento_Afectado_Contingencia.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_Factura_Id")))

                            If Documento_Afectado_Contingencia.Open Then
                                If Documento_Afectado_Contingencia.RowCount > 0 Then
                                    ' A short folio on the affected document keeps it as
                                    ' "Contingencia" whatever its type.
                                    If Documento_Afectado_Contingencia.Data.Rows(0)("Factura_Folio_Electronico").ToString.Length < 20 Then
                                        Fila("Factura_Electronica_Devolucion") = "Contingencia"
                                    Else
                                        ' The object is compared to a string through late binding;
                                        ' only "TQ" and "FA" get a folio-based label, and every
                                        ' other type becomes "Contingencia".
                                        If Documento_Afectado_Contingencia.Data.Rows(0)("SubDoc_Tipo_Consecutivo") = "TQ" Then
                                            Fila("Factura_Electronica_Devolucion") = "Tiquete Electrónico: " + Documento_Afectado_Contingencia.Data.Rows(0)("Factura_Folio_Electronico")
                                        ElseIf Documento_Afectado_Contingencia.Data.Rows(0)("SubDoc_Tipo_Consecutivo") = "FA" Then
                                            Fila("Factura_Electronica_Devolucion") = "Factura Electrónica: " + Documento_Afectado_Contingencia.Data.Rows(0)("Factura_Folio_Electronico")
                                        Else
                                            Fila("Factura_Electronica_Devolucion") = "Contingencia"
                                        End If
                                    End If
                                Else

                                    ' No invoice row matched, so the same query object is cleared
                                    ' and rebuilt against the ticket header with the same five
                                    ' keys.
                                    Documento_Afectado_Contingencia.Clear()
                                    Documento_Afectado_Contingencia.Selected(New TField("A", "Factura_Folio_Electronico"))
                                    Documento_Afectado_Contingencia.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
                                    Documento_Afectado_Contingencia.From(New TFrom("Ticket_Encabezado", "A", True))
                                    Documento_Afectado_Contingencia.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Fila("Emp_Id")))
                                    Documento_Afectado_Contingencia.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Fila("TipoDoc_Factura")))
                                    Documento_Afectado_Contingencia.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_Factura")))
                                    Documento_Afectado_Contingencia.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Fila("Caja_Factura")))
                                    Documento_Afectado_Contingencia.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_Factura_Id")))
                                    ' If this query fails to open or returns no row, the row keeps
                                    ' the label from the SQL CASE. Neither outcome sets _MsgError
                                    ' or stops the loop.
                                    If Documento_Afectado_Contingencia.Open Then
                                        If Documento_Afectado_Contingencia.RowCount > 0 Then
                                            If Documento_Afectado_Contingencia.Data.Rows(0)("Factura_Folio_Electronico").ToString.Length < 20 Then
                                                Fila("Factura_Electronica_Devolucion") = "Contingencia"
                                            Else
                                                ' Same labelling rule as for the invoice lookup:
                                                ' "TQ" and "FA" get their prefix plus the folio, and
                                                ' anything else becomes "Contingencia".
                                                If Documento_Afectado_Contingencia.Data.Rows(0)("SubDoc_Tipo_Consecutivo") = "TQ" Then
                                                    Fila("Factura_Electronica_Devolucion") = "Tiquete Electrónico: " + Documento_Afectado_Contingencia.Data.Rows(0)("Factura_Folio_Electronico")
                                                ElseIf Documento_Afectado_Contingencia.Data.Rows(0)("SubDoc_Tipo_Consecutivo") = "FA" Then
                                                    Fila("Factura_Electronica_Devolucion") = "Factura Electrónica: " + Documento_Afectado_Contingencia.Data.Rows(0)("Factura_Folio_Electronico")
                                                Else
                                                    Fila("Factura_Electronica_Devolucion") = "Contingencia"
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        End If
                        'CONTINGENCIA DOCUMENTO AFECTADO NC

                    Next
                    ' Continuar is still True here, so the service and tax loading always runs
                    ' once rows exist.
                    If Continuar Then


                        ' Services come from the ticket table first. Only the exact message "No
                        ' hay datos" sends the search to the invoice table; any other failure
                        ' message returns False at once.
                        If Not Carga_Servicios_Reimpresion(pParam, "Ticket_Detalle_Servicio") Then
                            If _MsgError = "No hay datos" Then
                                If Not Carga_Servicios_Reimpresion(pParam, "Factura_Detalle_Servicio") Then
                                    ' The empty Then branch accepts "No hay datos" from both
                                    ' sources, so a note without services still succeeds.
                                    If _MsgError = "No hay datos" Then
                                    Else
                                        Return False
                                    End If
                                End If
                            Else
                                Return False
                            End If
                        End If

                        ' Taxes follow the same two-step rule as services, trying "Ticket" and
                        ' then "Factura". On success _MsgError may still hold "No hay datos" from
                        ' an earlier step.
                        If Not Carga_Impuesto_Reimpresion(pParam, "Ticket") Then
                            If _MsgError = "No hay datos" Then
                                If Not Carga_Impuesto_Reimpresion(pParam, "Factura") Then
                                    If _MsgError = "No hay datos" Then
                                    Else
                                        Return False
                                    End If
                                End If
                            Else
                                Return False
                            End If
                        End If

                    End If

                    ' The success path returns with the "Detalle" table left in _Data.
                    Return Continuar
                Else
                    ' The query ran but matched nothing, for example because one joined table had
                    ' no row. The same "No hay datos" text that the loaders are checked against is
                    ' reported here.
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' The union's own error text is logged under this method's name and also kept in
                ' _MsgError for the caller.
                Metodos.Save_Msg(Me, Union.MSG_Error, "Imprimir_Nota_Credito")
                _MsgError = Union.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Logged with the exception's Source. An exception raised after the "Detalle" table
            ' was added leaves that table in _Data while the method returns False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
