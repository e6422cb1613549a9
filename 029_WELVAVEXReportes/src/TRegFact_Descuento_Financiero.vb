' Builds the query for a sales-margin report over ticket and invoice detail lines that carry a
' discount row of origin 6. Generar_Query first builds two inner queries with identical select
' lists, one over the ticket tables and one over the invoice tables. They share the same join
' aliases and the same computed expression objects, and both are added to _Union. An outer query
' reads that union as TMP, joins branch, zone, client, article, category, cashier and monedero
' lookups, and either lists every line or sums per branch, document type, client and department,
' depending on _Param.Detallado. General and company parameters decide the optional columns, the
' reference format and how many subcategory levels are joined, and LlenarDataSet adds a renamed
' copy of the DataTable it receives to _Datos.
Option Strict Off

Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros

''' <summary>
''' Supplies the two overrides that TReporteBase calls into, working through the inherited members
''' _Transaccion, _Param, _Union, _Query and _Datos.
''' </summary>
Public Class TRegFact_Descuento_Financiero
	Inherits TReporteBase

	Public Sub New(pParamRep As WELVAVEX.AccesoTablas.TParamRep)
		' The report parameters go straight to the base class along with the fixed string
		' "DsReportes"; this class keeps no state of its own.
		MyBase.New(pParamRep, "DsReportes")
	End Sub

	Protected Overrides Sub Generar_Query()
		' N_Log reads the ticket tables and N_LogN the invoice tables, both on the transaction's
		' connection, so they can become the two halves of _Union.
		Dim N_Log As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
		Dim N_LogN As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

		Dim P As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
		' Load must run before P.Param is read further down, because Utiliza_Marcas_Comerciales
		' and SubNivelesCategoria decide which columns and joins are added.
		P.Load()

		Dim PE As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
		' Ceros only picks the Referencia format in the detailed branch: 0 or 4 gives a padded
		' branch-till-number string, 1 gives the CAI number with a quote prefix, and any other
		' value gives the raw CAI number.
		Dim Ceros = CInt(PE.ParametroValor(_Param.Empresa, "Formato_Pais"))

		' Right join of the ticket detail on the five-part document key. The alias TD is also used
		' by JF, so the FExp expressions below work unchanged in both union branches.
		Dim J As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Ticket_Detalle", "TD", True)
		With J
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "TipoDoc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "TipoDoc_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Suc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "Suc_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Caja_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "Caja_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "Factura_Id"))
		End With


		' Inner join keyed by the document key plus Articulo_Id and restricted to Descuento_Origen
		' 6. Only detail lines with such a discount row survive, and a line with several matching
		' rows appears once per row.
		Dim JTDD As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Ticket_Detalle_Descuento", "TDD", True)
		With JTDD
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "TipoDoc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "TipoDoc_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Suc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Suc_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Caja_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Caja_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Factura_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Factura_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Articulo_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Articulo_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TDD", "Descuento_Origen"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(6))

		End With

		' Mirror of J for the invoice tables, with the same aliases TE and TD so the shared select
		' list resolves in this branch too.
		Dim JF As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Factura_Detalle", "TD", True)
		With JF
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "TipoDoc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "TipoDoc_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Suc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "Suc_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Caja_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "Caja_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TD", "Factura_Id"))
		End With

		' Mirror of JTDD for invoice discounts, again aliased TDD so FExp10 reads
		' Descuento_Porcentaje in either branch.
		Dim JFDD As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Factura_Detalle_Descuento", "TDD", True)
		With JFDD
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "TipoDoc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "TipoDoc_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Suc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Suc_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Caja_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Caja_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Factura_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Factura_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Articulo_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TDD", "Articulo_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TDD", "Descuento_Origen"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(6))
		End With
		' Article joined to the detail line inside each branch; it supplies Articulo_Fundacion for
		' Case_Fundacion. The same object is added to both branch queries.
		Dim JA As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Articulo", "A", True)
		With JA
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TD", "Articulo_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
		End With

		' From here on the joins reference TMP, the union's columns, and belong only to the outer
		' query. Each right join keeps every row of the newly joined table and drops earlier rows
		' that find no match. Rows added for unmatched lookup entries carry null TMP columns and
		' are later removed by the TMP.TipoDoc_Id IN filter, because null never satisfies IN.
		Dim JSU As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Sucursal", "S", True)
		With JSU
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Suc_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("S", "Suc_Id"))
		End With

		' Zone is reached through the branch row, so JZ must be added after JSU.
		Dim JZ As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Zona", "Z", True)
		With JZ
			.Where(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("Z", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("S", "Zona_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("Z", "Zona_Id"))
		End With

		' Nivel3 is matched on all three level ids stored on the branch.
		Dim JN As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Nivel3", "N", True)
		With JN
			.Where(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("N", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("S", "Nivel1_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("N", "Nivel1_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("S", "Nivel2_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("N", "Nivel2_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("S", "Nivel3_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("N", "Nivel3_Id"))
		End With

		' JTC keys on C.Tipo_Id, so the client join has to be added before it.
		Dim JC As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Cliente", "C", True)
		With JC
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Cliente_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("C", "Cliente_Id"))
		End With

		Dim JTC As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Tipo_Cliente", "TC", True)
		With JTC
			.Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TC", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("C", "Tipo_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("TC", "Tipo_Id"))
		End With

		' A second article join, separate from JA because it keys on TMP instead of TD. It reuses
		' alias A, so Case_Cod_Articulo and the department, house, brand and category joins refer
		' to this instance in the outer query.
		Dim JA2 As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Articulo", "A", True)
		With JA2
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Articulo_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
		End With


		' Department, Casa, Marca and the category joins all key off A, so they must follow JA2 in
		' the From order.
		Dim JDep As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Departamento", "D", True)
		With JDep
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("D", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Depto_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("D", "Depto_Id"))
		End With

		Dim JCasa As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Casa", "CS", True)
		With JCasa
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("CS", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Casa_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("CS", "Casa_Id"))
		End With

		Dim JM As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Marca", "M", True)
		With JM
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("M", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Marca_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("M", "Marca_Id"))
		End With

		Dim JCA As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Categoria_Articulo", "CA", True)
		With JCA
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("CA", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("CA", "Categoria_Id"))
		End With

		' The subcategory key includes Categoria_Id, so a subcategory id alone never matches
		' across categories.
		Dim JSCA As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "SubCategoria_Articulo", "SCA", True)
		With JSCA
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA", "Categoria_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA", "SubCategoria_Id"))
		End With

		' Right join to the rows returned by FN_Tabla_Sucursal, called with _Param.Subcategorias
		' as a single quoted literal with embedded single quotes doubled so the text cannot end
		' the literal early. Its Emp_ID and Suc_ID columns are compared with the article's
		' Categoria_Id and SubCategoria_Id, so each returned pair acts as a category/subcategory
		' pair.
		Dim JSUB As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "FN_Tabla_Sucursal('" & Replace(_Param.Subcategorias, "'", "''") & "')", "SUB", False)
		With JSUB
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SUB", "Emp_ID"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SUB", "Suc_ID"))
		End With

		' The cashier is matched on Usuario_Id alone, without Emp_Id.
		Dim JSU1 As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Right, "Seg_Usuario", "SU", True)
		With JSU1
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Usuario_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SU", "Usuario_Id"))
		End With

		' SCA2, SCA3 and SCA4 are inner joins added only when SubNivelesCategoria allows them.
		' When present, they drop articles lacking a row at that level.
		Dim JSCA2 As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "SubCategoria2_Articulo", "SCA2", True)
		With JSCA2
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA2", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA2", "Categoria_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA2", "SubCategoria_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA2", "SubCategoria2_Id"))
		End With

		Dim JSCA3 As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "SubCategoria3_Articulo", "SCA3", True)
		With JSCA3
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA3", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA3", "Categoria_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA3", "SubCategoria_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA3", "SubCategoria2_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria3_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA3", "SubCategoria3_Id"))
		End With

		Dim JSCA4 As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "SubCategoria4_Articulo", "SCA4", True)
		With JSCA4
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA4", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA4", "Categoria_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA4", "SubCategoria_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA4", "SubCategoria2_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria3_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA4", "SubCategoria3_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria4_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("SCA4", "SubCategoria4_Id"))
		End With

		' Both monedero joins are left joins. In the detailed report, a line without a matching
		' card or plan row is still listed with an empty plan.
		Dim JT As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Monedero_Tarjetas", "MT", True)
		With JT
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("MT", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "MonederoTarj_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("MT", "MonederoTarj_Id"))
		End With

		' Keyed on MT, so it must follow JT. A line without a card row therefore also gets a null
		' plan.
		Dim JMM As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Monedero_Plan", "MP", True)
		With JMM
			.Where(New WELVAVEX.AccesoDatos.TField("MT", "Emp_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("MP", "Emp_Id"))
			.Where(New WELVAVEX.AccesoDatos.TField("MT", "Monedero_id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("MP", "Monedero_Id"))
		End With

		' Inner join on Marca_Comercial_Id only, added solely when commercial brands are enabled.
		' In that case, lines whose id has no Marca_Comercial row are dropped.
		Dim JMarca_Comercial As TJoin = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Marca_Comercial", "MC", True)
		With JMarca_Comercial
			.Where(New WELVAVEX.AccesoDatos.TField("TMP", "Marca_Comercial_Id"), OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("MC", "Marca_Comercial_Id"))
		End With

		Dim FExp1 As TExpOperation
		Dim FExp2 As TExpOperation
		Dim FExp3 As TExpOperation
		Dim FExp4 As TExpOperation
		Dim FExp5 As TExpOperation
		Dim FExp6 As TExpOperation
		Dim FExp7 As TExpOperation
		Dim FExp8 As TExpOperation
		Dim FExp9 As TExpOperation
		Dim FExp10 As TExpOperation
		Dim FExp11 As TExpOperation
		Dim FExp12 As TExpOperation
		Dim FExp13 As TExpOperation

		' Worked example used below: Cantidad 2, Precio_Unitario 100, Detalle_Descuento_Monto 15,
		' Costo_Unitario 60, Descuento_Porcentaje 10. Venta_Bruta = 2 * 100 = 200.
		FExp1 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad"), WELVAVEX.AccesoDatos.OperacionExp.Mult, New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Precio_Unitario"), "Venta_Bruta")
		' Unaliased line discount, 2 * 15 = 30 in the example; it only feeds Descuento.
		FExp2 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad"), WELVAVEX.AccesoDatos.OperacionExp.Mult, New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Descuento_Monto"))
		' Quantity times the discounted unit price, 2 * (100 - 15) = 170, the base of Venta_Neta.
		FExp3 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad"), WELVAVEX.AccesoDatos.OperacionExp.Mult, New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Precio_Unitario"), WELVAVEX.AccesoDatos.OperacionExp.Resta, New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Descuento_Monto")))
		' Costo_Total = 2 * 60 = 120.
		FExp4 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad"), WELVAVEX.AccesoDatos.OperacionExp.Mult, New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Costo_Unitario"), "Costo_Total")
		' Unit margin after discount: 100 - 15 = 85, then 85 - 60 = 25 in FExp6.
		FExp5 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Precio_Unitario"), WELVAVEX.AccesoDatos.OperacionExp.Resta, New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Descuento_Monto"))
		FExp6 = New WELVAVEX.AccesoDatos.TExpOperation(FExp5, WELVAVEX.AccesoDatos.OperacionExp.Resta, New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Costo_Unitario"))

		' Line margin before the laboratory share, 2 * 25 = 50.
		FExp7 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad"), WELVAVEX.AccesoDatos.OperacionExp.Mult, FExp6)
		' Desc_Financiero adds the two per-line amounts as stored, without multiplying by the
		' quantity, unlike Desc_Monedero below.
		FExp8 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Desc_Financiero_Monto"), WELVAVEX.AccesoDatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Comision_Adm_Seguro"), "Desc_Financiero")
		' Desc_Monedero is the quantity times the per-unit accumulated amount.
		FExp9 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad"), WELVAVEX.AccesoDatos.OperacionExp.Mult, New WELVAVEX.AccesoDatos.TField("TD", "Detalle_AcumMonedero"), "Desc_Monedero")
		' FExp10 to FExp12 give the laboratory share: 10 / 100 = 0.1, then 100 * 0.1 = 10 per
		' unit, then 2 * 10 = 20 for the line.
		FExp10 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TDD", "Descuento_Porcentaje"), WELVAVEX.AccesoDatos.OperacionExp.Div, New TValue(100))
		FExp11 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Precio_Unitario"), WELVAVEX.AccesoDatos.OperacionExp.Mult, FExp10)
		FExp12 = New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad"), WELVAVEX.AccesoDatos.OperacionExp.Mult, FExp11)
		' Descuento = 30 - ISNULL(20, 0) = 10. The ISNULL turns a null percentage into a zero
		' share, so the whole line discount remains.
		FExp13 = New WELVAVEX.AccesoDatos.TExpOperation(FExp2, WELVAVEX.AccesoDatos.OperacionExp.Resta, New WELVAVEX.AccesoDatos.TIsNull(FExp12, New WELVAVEX.AccesoDatos.TValue(0)), "Descuento")
		Dim FExp14 As TExpOperation

		' Ganancia_Neta = 50 + 20 = 70, which equals Venta_Neta minus Costo_Total (190 - 120).
		FExp14 = New WELVAVEX.AccesoDatos.TExpOperation(FExp7, WELVAVEX.AccesoDatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TIsNull(FExp12, New WELVAVEX.AccesoDatos.TValue(0)), "Ganancia_Neta")
		Dim FExp15 As TExpOperation
		' Venta_Neta = 170 + 20 = 190, which equals Venta_Bruta minus Descuento (200 - 10). The
		' laboratory share is added back to the sale, not treated as a store discount.
		FExp15 = New WELVAVEX.AccesoDatos.TExpOperation(FExp3, WELVAVEX.AccesoDatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TIsNull(FExp12, New WELVAVEX.AccesoDatos.TValue(0)), "Venta_Neta")
		Dim Case_Tipo_Venta As TCase
		' Maps the header's Factura_Origen code to a label. FA and PR share the same label, and
		' any other code yields an empty string.
		Case_Tipo_Venta = New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Origen"), New WELVAVEX.AccesoDatos.TValue(""), "Tipo_Venta")
		With Case_Tipo_Venta
			.AddWhen(New WELVAVEX.AccesoDatos.TValue("FA"), New WELVAVEX.AccesoDatos.TValue("Ventas Tienda"))
			.AddWhen(New WELVAVEX.AccesoDatos.TValue("EX"), New WELVAVEX.AccesoDatos.TValue("Ventas Express"))
			.AddWhen(New WELVAVEX.AccesoDatos.TValue("PU"), New WELVAVEX.AccesoDatos.TValue("Ventas AKI"))
			.AddWhen(New WELVAVEX.AccesoDatos.TValue("PR"), New WELVAVEX.AccesoDatos.TValue("Ventas Tienda"))
		End With
		Dim Case_Fundacion As TCase
		' When the article's Articulo_Fundacion is 1, Fundacion is Venta_Neta minus Costo_Total
		' (190 - 120 = 70 in the example); otherwise it is 0.
		Case_Fundacion = New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Fundacion"), New WELVAVEX.AccesoDatos.TValue(0), "Fundacion")
		With Case_Fundacion
			.AddWhen(New WELVAVEX.AccesoDatos.TValue(1), New WELVAVEX.AccesoDatos.TExpOperation(FExp15, WELVAVEX.AccesoDatos.OperacionExp.Resta, FExp4))
		End With

		' The select list of N_Log and N_LogN must keep the same columns in the same order,
		' because the outer query reads them positionally as one derived table TMP.
		With N_Log
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Emp_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Suc_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Caja_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "TipoDoc_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "SubDoc_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Numero_CAI"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Cliente_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "MonederoTarj_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Fecha"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Usuario_Id"))
			' The same TCase object is selected in both branches; it works in each because both
			' use alias TE.
			.Selected(Case_Tipo_Venta)
			.Selected(New WELVAVEX.AccesoDatos.TField("TD", "Articulo_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad", "Cantidad"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Precio_Unitario", "Precio_Unitario"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Costo_Unitario", "Costo_Unitario"))
			.Selected(FExp1)
			.Selected(FExp13)
			.Selected(FExp15)
			.Selected(FExp4)
			.Selected(FExp14)
			.Selected(FExp9)
			.Selected(FExp8)
			' Exposes the laboratory share as its own column, using the same null-to-zero rule as
			' Descuento, Venta_Neta and Ganancia_Neta.
			.Selected(New WELVAVEX.AccesoDatos.TIsNull(FExp12, New WELVAVEX.AccesoDatos.TValue(0), "Desc_Laboratorio"))
			.Selected(Case_Fundacion)
			' Carried through the union so the outer query can join Marca_Comercial on TMP.
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Marca_Comercial_Id"))
			' Ticket header first, then J, JTDD and JA in that order, since each join's condition
			' refers to aliases introduced before it.
			.From(New WELVAVEX.AccesoDatos.TFrom("Ticket_Encabezado", "TE", True))
			.From(J)
			.From(JTDD)
			.From(JA)
			' Company, branch list and date range are applied inside each branch, so the union
			' holds only the requested documents.
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New TValue(_Param.Empresa))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Sucursales))
			' Style 112 turns the date into yyyymmdd text, dropping the time of day. The exclusive
			' upper bound of Fecha_Fin plus one day therefore includes the whole last day.
			.Where(New WELVAVEX.AccesoDatos.TField("Convert(Varchar(10), TE.Factura_Fecha, 112)"), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
			.Where(New WELVAVEX.AccesoDatos.TField("Convert(Varchar(10), TE.Factura_Fecha, 112)"), WELVAVEX.AccesoDatos.OperadoresFiltros.menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

		End With

		' Invoice branch, identical to N_Log except for the header and detail tables it reads.
		With N_LogN
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Emp_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Suc_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Caja_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "TipoDoc_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "SubDoc_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Numero_CAI"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Cliente_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "MonederoTarj_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Factura_Fecha"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Usuario_Id"))
			.Selected(Case_Tipo_Venta)
			.Selected(New WELVAVEX.AccesoDatos.TField("TD", "Articulo_Id"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Cantidad", "Cantidad"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Precio_Unitario", "Precio_Unitario"))
			.Selected(New WELVAVEX.AccesoDatos.TField("TD", "Detalle_Costo_Unitario", "Costo_Unitario"))
			.Selected(FExp1)
			.Selected(FExp13)
			.Selected(FExp15)
			.Selected(FExp4)
			.Selected(FExp14)
			.Selected(FExp9)
			.Selected(FExp8)
			.Selected(New WELVAVEX.AccesoDatos.TIsNull(FExp12, New WELVAVEX.AccesoDatos.TValue(0), "Desc_Laboratorio"))
			.Selected(Case_Fundacion)
			.Selected(New WELVAVEX.AccesoDatos.TField("TE", "Marca_Comercial_Id"))
			' Factura_Encabezado takes alias TE so the shared expressions and Case_Tipo_Venta
			' resolve here as well.
			.From(New WELVAVEX.AccesoDatos.TFrom("Factura_Encabezado", "TE", True))
			.From(JF)
			.From(JFDD)
			.From(JA)
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New TValue(_Param.Empresa))
			.Where(New WELVAVEX.AccesoDatos.TField("TE", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Sucursales))
			.Where(New WELVAVEX.AccesoDatos.TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
			.Where(New WELVAVEX.AccesoDatos.TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), WELVAVEX.AccesoDatos.OperadoresFiltros.menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
		End With

		' Ticket lines first, invoice lines second; both become the derived table TMP below.
		_Union.AddSql(N_Log)
		_Union.AddSql(N_LogN)

		Dim Case_nombre_TipoDoc As TCase
		' Labels the document type: 1, 3 and 4 have their own labels, and every other id,
		' including 5, which passes the later filter, falls to the default label.
		Case_nombre_TipoDoc = New TCase(New TField("TMP", "TipoDoc_Id"), New TValue("Devolución Crédito"), "'Tipo Documento'")


		With Case_nombre_TipoDoc
			.AddWhen(New WELVAVEX.AccesoDatos.TValue(1), New WELVAVEX.AccesoDatos.TValue("Contado"))
			.AddWhen(New WELVAVEX.AccesoDatos.TValue(3), New WELVAVEX.AccesoDatos.TValue("Devolución Contado"))
			.AddWhen(New WELVAVEX.AccesoDatos.TValue(4), New WELVAVEX.AccesoDatos.TValue("Crédito"))

		End With

		' Detailed mode lists one row per union row; the else branch aggregates.
		If _Param.Detallado Then

			' Shows A.Articulo_Id when ISNULL(A.Articulo_Id, '') equals the principal code, and
			' the principal code otherwise.
			Dim Case_Cod_Articulo As New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), New WELVAVEX.AccesoDatos.TValue("")), New WELVAVEX.AccesoDatos.TField("A", "Articulo_Codigo_Principal"), "'Cód Artículo'")

			With Case_Cod_Articulo
				.AddWhen(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Codigo_Principal"), New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
			End With

			With _Query
				' SQL Server FORMAT renders the date as text on a 12-hour clock with an AM/PM
				' designator.
				.Selected(New WELVAVEX.AccesoDatos.TField("Format(TMP.Factura_Fecha, 'dd/MM/yyyy hh:mm:ss tt') Fecha"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Suc_Id", "'Cód Sucursal'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre", "Sucursal"))
				.Selected(New WELVAVEX.AccesoDatos.TField("Z", "Zona_Nombre", "Zona"))
				.Selected(New WELVAVEX.AccesoDatos.TField("N", "Nivel3_Nombre"))

				' This column and the JMarca_Comercial join below are controlled by the same flag
				' and have to change together.
				If P.Param.Utiliza_Marcas_Comerciales Then
					.Selected(New WELVAVEX.AccesoDatos.TField("MC", "Marca_Nombre", "'Marca Comercial'"))
				End If

				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Tipo_Venta", "'Tipo de Venta'"))
				.Selected(Case_nombre_TipoDoc)
				.Selected(New WELVAVEX.AccesoDatos.TField("TC", "Tipo_Nombre", "'Tipo Cliente'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Cliente_Id", "'Cód Cliente'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("C", "Cliente_Nombre", "Cliente"))
				.Selected(New WELVAVEX.AccesoDatos.TField("D", "Depto_Nombre", "Departamento"))
				.Selected(New WELVAVEX.AccesoDatos.TField("CS", "Casa_Nombre", "Casa"))
				.Selected(New WELVAVEX.AccesoDatos.TField("M", "Marca_Nombre", "Marca"))
				.Selected(New WELVAVEX.AccesoDatos.TField("CA", "Categoria_Nombre", "Categoría"))
				.Selected(New WELVAVEX.AccesoDatos.TField("SCA", "SubCategoria_Nombre", "'Subcategoría 1'"))
				' With fewer levels, an empty string with the same alias keeps the column layout
				' fixed. For example, SubNivelesCategoria 3 shows level 2 and blanks for levels 3
				' and 4.
				If P.Param.SubNivelesCategoria > 2 Then
					.Selected(New WELVAVEX.AccesoDatos.TField("SCA2", "SubCategoria2_Nombre", "'Subcategoría 2'"))
				Else
					.Selected(New TValue("", "SubCategoria2_Nombre", "'Subcategoría 2'"))
				End If
				If P.Param.SubNivelesCategoria > 3 Then
					.Selected(New WELVAVEX.AccesoDatos.TField("SCA3", "SubCategoria3_Nombre", "'Subcategoría 3'"))
				Else
					.Selected(New TValue("", "SubCategoria3_Nombre", "'Subcategoría 3'"))
				End If
				If P.Param.SubNivelesCategoria > 4 Then
					.Selected(New WELVAVEX.AccesoDatos.TField("SCA4", "SubCategoria4_Nombre", "'Subcategoría 4'"))
				Else
					.Selected(New TValue("", "SubCategoria4_Nombre", "'Subcategoría 4'"))
				End If

				If Ceros = 0 Or Ceros = 4 Then
					' Pads the parts, so branch 5, till 2 and document 123 give 005-02-0000123.
					.Selected(New WELVAVEX.AccesoDatos.TField("", "format(TMP.Suc_Id,'000') + '-' + format(TMP.Caja_Id,'00') + '-' + format(TMP.Factura_Id,'0000000')", "Referencia"))
				ElseIf Ceros = 1 Then
					' The SQL literal '''' is a single quote character, concatenated in front of
					' the CAI number.
					.Selected(New WELVAVEX.AccesoDatos.TField("", "+''''+ TMP.Factura_Numero_CAI", "Referencia"))
				Else
					.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Factura_Numero_CAI", "Referencia"))
				End If
				.Selected(New WELVAVEX.AccesoDatos.TField("SU", "Usuario_Nombre", "Cajero"))
				' Because the monedero joins are left joins, a missing plan shows as an empty
				' string instead of null.
				.Selected(New WELVAVEX.AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("MP", "Monedero_Nombre"), New WELVAVEX.AccesoDatos.TValue(""), "'Plan Monedero'"))
				.Selected(Case_Cod_Articulo)
				.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre", "Artículo"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Cantidad"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Precio_Unitario", "'Precio Unitario'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Venta_Bruta", "'Venta Bruta'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Descuento"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Venta_Neta", "'Venta Neta'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Costo_Unitario", "'Costo Unitario'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Costo_Total", "'Costo Total'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Ganancia_Neta", "'Ganancia Neta'"))
				' Divides by Venta_Neta, or by 1 when it is 0. The example gives 70 / 190 * 100 ≈
				' 36.84; a zero-sale line shows its profit times 100.
				.Selected(New WELVAVEX.AccesoDatos.TField("", "(TMP.Ganancia_Neta / case when TMP.Venta_Neta=0 then 1 else TMP.Venta_Neta end) * 100", "'% Utilidad Bruta'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Desc_Monedero", "'Desc Monedero'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Desc_Financiero", "'Desc Financiero'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Desc_Laboratorio", "'Desc Laboratorio'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Fundacion", "Fundación"))
				' With Desc_Monedero 4, Desc_Financiero 6 and Fundacion 0, the example gives 70 -
				' 4 - 6 - 0 = 60.
				.Selected(New WELVAVEX.AccesoDatos.TField("", "TMP.Ganancia_Neta - TMP.Desc_Monedero - TMP.Desc_Financiero - TMP.Fundacion", "'Ganancia Financiera'"))
				' Same zero guard as the gross margin: 60 / 190 * 100 ≈ 31.58 in the example.
				.Selected(New WELVAVEX.AccesoDatos.TField("", "((TMP.Ganancia_Neta - TMP.Desc_Monedero - TMP.Desc_Financiero - TMP.Fundacion) / case when TMP.Venta_Neta=0 then 1 else TMP.Venta_Neta end) * 100", "'% Utilidad Neta'"))

				' The union comes first, then the lookups in dependency order: branch before zone
				' and level, client before client type, article before its department, house,
				' brand and categories.
				.From(New TFrom(_Union, "TMP"))
				.From(JSU)
				.From(JZ)
				.From(JN)
				.From(JC)
				.From(JTC)
				.From(JA2)
				.From(JDep)
				.From(JCasa)
				.From(JM)
				.From(JSUB)
				.From(JCA)
				.From(JSCA)
				.From(JSU1)
				' These conditions must match those that add the SCA2 to SCA4 columns above, or
				' the select would refer to aliases absent from the From.
				If P.Param.SubNivelesCategoria > 2 Then
					.From(JSCA2)
				End If
				If P.Param.SubNivelesCategoria > 3 Then
					.From(JSCA3)
				End If
				If P.Param.SubNivelesCategoria > 4 Then
					.From(JSCA4)
				End If
				.From(JT)
				.From(JMM)
				If P.Param.Utiliza_Marcas_Comerciales Then
					.From(JMarca_Comercial)
				End If
				' These IN filters also drop rows with a null client type or department, so
				' unmatched lookups remove a line.
				.Where(New WELVAVEX.AccesoDatos.TField("TC", "Tipo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.TiposDeCliente))
				.Where(New WELVAVEX.AccesoDatos.TField("D", "Depto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Departamentos))
				' A house filter is applied only when _Param.Casas is not empty; otherwise every
				' house passes.
				If Not String.IsNullOrEmpty(_Param.Casas) Then
					.Where(New WELVAVEX.AccesoDatos.TField("CS", "Casa_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Casas))
				End If
				' Restricts the union to document types 1, 3, 4 and 5 and removes rows brought in
				' only by the right joins.
				.Where(New WELVAVEX.AccesoDatos.TField("TMP", "TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto("1,3,4,5"))

				' Rows are sorted by branch, then article id.
				.OrdenBy(New WELVAVEX.AccesoDatos.TField("TMP", "Suc_Id"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
				.OrdenBy(New WELVAVEX.AccesoDatos.TField("TMP", "Articulo_Id"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
			End With

		Else
			' Each numeric union column is summed under the same header the detailed branch uses.
			Dim Suma_Venta_Bruta As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Venta_Bruta"), "'Venta Bruta'")
			Dim Suma_Descuento As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Descuento"), "Descuento")
			Dim Suma_Venta_Neta As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Venta_Neta"), "'Venta Neta'")
			Dim Suma_Costo_Total As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Costo_Total"), "'Costo Total'")
			Dim Suma_Ganancia_Neta As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Ganancia_Neta"), "'Ganancia Neta'")
			Dim Suma_Desc_Monedero As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Desc_Monedero"), "'Desc Monedero'")
			Dim Suma_Desc_Financiero As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Desc_Financiero"), "'Desc Financiero'")
			Dim Suma_Desc_Laboratorio As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Desc_Laboratorio"), "'Desc Laboratorio'")
			Dim Suma_Fundacion As New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("TMP", "Fundacion"), "Fundación")

			' The summary has no date, article or category columns, so each output row covers
			' every line of a branch, document type, client and department.
			With _Query
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Suc_Id", "'Cód Sucursal'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre", "Sucursal"))
				.Selected(New WELVAVEX.AccesoDatos.TField("Z", "Zona_Nombre", "Zona"))
				.Selected(New WELVAVEX.AccesoDatos.TField("N", "Nivel3_Nombre"))
				' Grouped by TMP.TipoDoc_Id below, which fixes the CASE result within each group.
				.Selected(Case_nombre_TipoDoc)
				If P.Param.Utiliza_Marcas_Comerciales Then
					.Selected(New WELVAVEX.AccesoDatos.TField("MC", "Marca_Nombre", "'Marca Comercial'"))
				End If
				.Selected(New WELVAVEX.AccesoDatos.TField("TC", "Tipo_Nombre", "'Tipo Cliente'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("TMP", "Cliente_Id", "'Cód Cliente'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("C", "Cliente_Nombre", "Cliente"))
				.Selected(New WELVAVEX.AccesoDatos.TField("D", "Depto_Nombre", "Departamento"))

				.Selected(Suma_Venta_Bruta)
				.Selected(Suma_Descuento)
				.Selected(Suma_Venta_Neta)
				.Selected(Suma_Costo_Total)
				.Selected(Suma_Ganancia_Neta)
				' The zero guard applies per row before summing, so each zero-sale row adds 1 to
				' the divisor. For example, Venta_Neta values 190 and 0 give a divisor of 191.
				.Selected(New WELVAVEX.AccesoDatos.TField("", "(Sum(TMP.Ganancia_Neta) / Sum(case when TMP.Venta_Neta=0 then 1 else TMP.Venta_Neta end)) * 100", "'% Utilidad Bruta'"))
				.Selected(Suma_Desc_Monedero)
				.Selected(Suma_Desc_Financiero)
				.Selected(Suma_Desc_Laboratorio)
				.Selected(Suma_Fundacion)
				' Computed from the summed columns, so it equals the sum of the per-line Ganancia
				' Financiera.
				.Selected(New WELVAVEX.AccesoDatos.TField("", "Sum(TMP.Ganancia_Neta) - Sum(TMP.Desc_Monedero) - Sum(TMP.Desc_Financiero) - Sum(TMP.Fundacion)", "'Ganancia Financiera'"))
				.Selected(New WELVAVEX.AccesoDatos.TField("", "((Sum(TMP.Ganancia_Neta) - Sum(TMP.Desc_Monedero) - Sum(TMP.Desc_Financiero) - Sum(TMP.Fundacion)) / Sum(case when TMP.Venta_Neta=0 then 1 else TMP.Venta_Neta end)) * 100", "'% Utilidad Neta'"))
				' The summary uses the same union and lookups up to the department and house
				' joins.
				.From(New TFrom(_Union, "TMP"))
				.From(JSU)
				.From(JZ)
				.From(JN)
				.From(JC)
				.From(JTC)
				.From(JA2)
				.From(JDep)
				.From(JCasa)
				' The summary joins Casa but neither the category, cashier nor monedero tables. As
				' a result, summary rows are not limited by the monedero joins.
				.From(JSUB)
				' As in the detailed branch, the flag adds the MC column, the MC join and its
				' group-by entry together.
				If P.Param.Utiliza_Marcas_Comerciales Then
					.From(JMarca_Comercial)
				End If
				' Filters match the detailed branch, so both modes cover the same set of lines.
				.Where(New WELVAVEX.AccesoDatos.TField("TC", "Tipo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.TiposDeCliente))
				.Where(New WELVAVEX.AccesoDatos.TField("D", "Depto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Departamentos))
				If Not String.IsNullOrEmpty(_Param.Casas) Then
					.Where(New WELVAVEX.AccesoDatos.TField("CS", "Casa_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Casas))
				End If
				' The same 1, 3, 4, 5 filter as the detailed branch, applied before grouping.
				.Where(New WELVAVEX.AccesoDatos.TField("TMP", "TipoDoc_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto("1,3,4,5"))

				' Every selected column that is not an aggregate is listed here. Adding a plain
				' column to the select list requires adding it to GroupBy too.
				.GroupBy("TMP", "Suc_Id")
				.GroupBy("S", "Suc_Nombre")
				.GroupBy("Z", "Zona_Nombre")
				.GroupBy("N", "Nivel3_Nombre")
				.GroupBy("TMP", "TipoDoc_Id")
				.GroupBy("TC", "Tipo_Nombre")
				.GroupBy("TMP", "Cliente_Id")
				.GroupBy("C", "Cliente_Nombre")
				.GroupBy("D", "Depto_Nombre")
				If P.Param.Utiliza_Marcas_Comerciales Then
					.GroupBy("MC", "Marca_Nombre")
				End If
				' Rows are sorted by branch, then by department name.
				.OrdenBy(New WELVAVEX.AccesoDatos.TField("TMP", "Suc_Id"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
				.OrdenBy(New WELVAVEX.AccesoDatos.TField("D", "Depto_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
			End With
		End If

	End Sub

	Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
		' A null table adds nothing, leaving _Datos unchanged.
		If Not IsNothing(Dt) Then
			' The name is set before the copy so the copy carries it too.
			Dt.TableName = "DevolucionesconSaldos"

			' A copy is added, so Tables.Add does not depend on whether Dt already belongs to
			' another DataSet, which would make it throw.
			_Datos.Tables.Add(GenerarEncabezado(Dt))
		End If
	End Sub

	''' <summary>
	''' Returns a separate table with Dt's schema, rows and name.
	''' </summary>
	Private Function GenerarEncabezado(Dt As DataTable) As DataTable
		Dim DtEnc As New DataTable("DevolucionesconSaldos")
		' DataTable.Copy returns a new table with structure and data, which replaces the empty
		' table created on the line above.
		DtEnc = Dt.Copy
		Return DtEnc
	End Function


End Class
