' Two report classes describe a SQL query with the WELVAVEX query objects and then load its result
' into the report dataset. Each class builds one semicolon-joined text column per row by nesting
' TConcat pieces. Each query is filtered by company, by an inclusive date range and by a set of
' branches taken from _Param. Generar_Query only fills _Query; LlenarDataSet takes a result
' DataTable, renames it and adds a copy to _Datos. The weekly class sums daily article statistics
' per branch and article and prefers a principal equivalent code; the totals class sums net sales
' per branch.
#Region " Imports "

Imports WELVAVEX.AccesoDatos

Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas

#End Region

''' <summary>
''' Produces one padded, semicolon-joined line per branch and article, with quantities and net sales
''' summed over the chosen dates.
''' </summary>
Public Class TRepFact_VentasSemanales
	Inherits TReporteBase

	Public Sub New(ByVal pParamRep As TParamRep)
		MyBase.New(pParamRep, "DsReportes")
	End Sub

	'GEN=Repo(Ventas Semanas (CSV))
	Protected Overrides Sub Generar_Query()
		' Crear un concepto para el nombre del Reporte (Repo1)
		Dim Sql As New System.Text.StringBuilder("")

		' Each TConcat wraps the one before, so the outer CampoPeriodo emits the fields in nesting
		' order. The code is the equivalent id if there is one, else the article id, left-filled
		' with zeros to 13 characters, e.g. '123' becomes '0000000000123'.
		Dim CampoSucursal As TConcat = New TConcat(New TField("", " Format(AxS.Suc_Id, '0000')"), New TField("", "Right('0000000000000' + IsNull(Tmp.Equivalente_Id, A.Articulo_Id), 13) ", ""), ";")
		Dim CampoTipoRegistro As TConcat = New TConcat(CampoSucursal, New TValue("E"), ";")
		Dim CampoArticulo_Id As TConcat = New TConcat(CampoTipoRegistro, New TField("", "Right('000000000000000' + A.Articulo_Id, 15) "), ";")
		' The name is cut to 77 characters and right-aligned with leading spaces, so 'ABC' becomes
		' 74 spaces followed by ABC.
		Dim CampoArticulo_NombreEtc As TConcat = New TConcat(CampoArticulo_Id, New TField("", "Right(Space(77) + SubString(A.Articulo_Nombre , 1, 77), 77)"), ";")
		' Quantities are floored before formatting, so 12.6 becomes '0000012'.
		Dim CampoCantidades As TConcat = New TConcat(CampoArticulo_NombreEtc, New TField("", "Format(Floor(sum(EVDA.Cantidades)), '0000000')"), ";")
		' The net value keeps two decimals with eight integer digits, so 1234.5 becomes
		' '00001234.50'.
		Dim CampoVenta_Valor As TConcat = New TConcat(CampoCantidades, New TField("", "Format(sum(EVDA.Venta_Valor), '00000000.00')"), ";")
		Dim CampoPI As TConcat = New TConcat(CampoVenta_Valor, New TField("", "' PI'"), ";")
		' These three fields and the two 20-space fields below always carry the same constant text
		' on every row.
		Dim CampoSemanaT1 As TConcat = New TConcat(CampoPI, New TValue("0000", ""), ";")
		Dim CampoSemanaT2 As TConcat = New TConcat(CampoSemanaT1, New TValue("0000", ""), ";")
		Dim CampoSemanaT3 As TConcat = New TConcat(CampoSemanaT2, New TValue("0000", ""), ";")
		Dim CampoPrecio_Venta_Lista As TConcat = New TConcat(CampoSemanaT3, New TField("", "'                    '"), ";")
		Dim CampoPaquete As TConcat = New TConcat(CampoPrecio_Venta_Lista, New TField("", "'                    '"), ";")
		' The last piece appends the period parameter and passes the name Ventas_Semanales for the
		' combined column.
		Dim CampoPeriodo As TConcat = New TConcat(CampoPaquete, New TValue(_Param.Periodo), "Ventas_Semanales", ";")
		'Relacionar las tablas
		Dim joSucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)

		' Matching S to both AxS and EVDA keeps only sales made in a branch to which the article
		' is assigned.
		With joSucursal
			.Where(New TField("AxS", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
			.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
			.Where(New TField("EVDA", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
		End With

		Dim joArticulo_x_Sucursal As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)

		With joArticulo_x_Sucursal
			.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
			.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
		End With

		' Daily net sales are price minus discount. This subquery has no filters of its own,
		' because company and dates are filtered on EVDA in the outer query.
		Dim qEVDA As New TQuery(_Transaccion.Conexion)

		With qEVDA
			.Selected(New TField("Emp_Id"))
			.Selected(New TField("Articulo_Id"))
			.Selected(New TField("Suc_Id"))
			.Selected(New TField("Fecha_Id"))
			.Selected(New TField("Sum(Estadistica_Cantidad_Lineas_Vta) Cantidades"))
			.Selected(New TField("Sum(Estadistica_Precio_Vta - Estadistica_Descuento_Vta) Venta_Valor"))
			.From(New TFrom("Estadistica_Vta_Dia_Articulo", True))
			.GroupBy("", "Emp_Id")
			.GroupBy("", "Suc_Id")
			.GroupBy("", "Articulo_Id")
			.GroupBy("", "Fecha_Id")
		End With

		Dim qEquivalente As New TQuery(_Transaccion.Conexion)

		With qEquivalente
			.Selected(New TField("Emp_Id"))
			.Selected(New TField("Articulo_Id"))
			.Selected(New TField("Equivalente_Id"))
			' Numbering restarts for each article, and principal equivalents sort first, so
			' Consecutivo 1 is the principal one when it exists.
			.Selected(New TField("Row_Number() Over(Partition By Articulo_Id Order By Articulo_Id Asc, Equivalente_Principal Desc) Consecutivo"))
			.From(New TFrom("Articulo_Equivalente", True))
			.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
		End With

		Dim qTmpAux As New TQuery(_Transaccion.Conexion)

		With qTmpAux
			.Selected(New TField("TmpAux", "Emp_Id"))
			.Selected(New TField("TmpAux", "Articulo_Id"))
			.Selected(New TField("TmpAux", "Equivalente_Id"))
			.From(New TFrom(qEquivalente, "TmpAux"))
			' Keeping only row 1 gives at most one equivalent per article, so the left join below
			' cannot duplicate sales rows.
			.Where(New TField("TmpAux", "Consecutivo"), OperadoresFiltros.Igual, New TValue(1))
		End With

		Dim joArticulo As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)

		With joArticulo
			.Where(New TField("EVDA", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			.Where(New TField("EVDA", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
		End With

		' This joins only on company and article; the branch of the sale is matched through
		' joSucursal.
		Dim jvEVDA As New TJoin(TTipoJoin.Inner, qEVDA, "EVDA")

		With jvEVDA
			.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("EVDA", "Emp_Id"))
			.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("EVDA", "Articulo_Id"))
		End With

		' The left join keeps articles with no equivalent. Tmp.Equivalente_Id is then null, and
		' IsNull in the code field falls back to the article id.
		Dim jvEquivalentes As New TJoin(TTipoJoin.Left, qTmpAux, "Tmp")

		With jvEquivalentes
			.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("Tmp", "Emp_Id"))
			.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("Tmp", "Articulo_Id"))
		End With

		' joSucursal is added last because its conditions refer to AxS and EVDA, which must
		' already be in the FROM clause.
		With _Query
			.Selected(CampoPeriodo)
			.From(New TFrom("Articulo", "A", True))
			.From(joArticulo_x_Sucursal)
			.From(jvEVDA)
			.From(jvEquivalentes)
			.From(joSucursal)
			.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
			.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(0))

			.Where(New TField("EVDA", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
			' Comparing below the end date plus one day includes the whole final day even when
			' Fecha_Id carries a time.
			.Where(New TField("EVDA", "Fecha_Id"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

			.Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

			' These columns cover every non-aggregated part of the concatenated field, so sums
			' span all days in the range for each branch and article.
			.GroupBy("AxS", "Suc_Id")
			.GroupBy("Tmp", "Equivalente_Id")
			.GroupBy("A", "Articulo_Id")
			.GroupBy("A", "Articulo_Nombre")

			.OrdenBy(New TField("AxS", "Suc_Id"), TipoOrden.Ascendente)
			.OrdenBy(New TField("A", "Articulo_Nombre"), TipoOrden.Ascendente)
		End With

	End Sub

	' Cargar las tablas necesarias con los datos obtenidos de la consulta y en el orden
	' deseado, para que se muestre en el Reporte, respetando los nombres dados en el
	' Diseño del Reporte (Método Generar_Diseño).
	Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
		' If there is no result table, nothing is added to _Datos.
		If IsNothing(Dt) Then Exit Sub

		' Nombre correcto de Tabla para el Modelo de Objetos del Dataset
		Dt.TableName = "CatalogoProductos"

		_Datos.Tables.Add(GenerarEncabezado(Dt))
	End Sub

	''' <summary>
	''' The new named table is replaced by Dt.Copy, so the result takes Dt's schema, rows and the
	''' name set just before.
	''' </summary>
	Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
		Dim dt_Encabezado As New DataTable("CatalogoProductos")
		dt_Encabezado = Dt.Copy

		Return dt_Encabezado
	End Function

End Class
' Se crea una clase ubicada dentro del Namespace de Reportes, que sirve como
' componente de Negocio, para un determinado Reporte.
Public Class TRepFact_VentasTotales
	Inherits TReporteBase

	Public Sub New(ByVal pParamRep As TParamRep)
		MyBase.New(pParamRep, "DsReportes")
	End Sub

	'GEN=Repo(Ventas Totales)
	Protected Overrides Sub Generar_Query()
		' Crear un concepto para el nombre del Reporte (Repo1)
		Dim CampoSucursal As TConcat = New TConcat(New TField("", "Format(S.Suc_Id, '0000')"), New TField("", " case when len(S.Suc_Nombre)>25 then substring(S.Suc_Nombre,1,25) else Right(Space(25)  + S.Suc_Nombre, 25) end", ""), ";")
		' This adds a four-space field after the branch code and its 25-character name; longer
		' names are cut and shorter ones are padded on the left.
		Dim CampoTipoRegistro As TConcat = New TConcat(CampoSucursal, New TField("", "Right(Space(4), 4)"), ";")
		' Missing sums become 0 and are rounded to whole units before padding to 11 digits, so
		' 1234.6 becomes '00000001235'.
		Dim CampoVentas As TConcat = New TConcat(CampoTipoRegistro, New TField("", "Format(Round(IsNull(Sum(EVDA.Estadistica_Precio_Vta - EVDA.Estadistica_Descuento_Vta), 0), 0), '00000000000')"), ";")
		' The last piece appends the period and passes the name Ventas_Totales for the combined
		' column.
		Dim CampoPeriodo As TConcat = New TConcat(CampoVentas, New TValue(_Param.Periodo), "Ventas_Totales", ";")

		'Relacionar las tablas
		Dim joSucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)

		With joSucursal
			.Where(New TField("EVDA", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
			.Where(New TField("EVDA", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
		End With

		Dim joArticulo As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)

		With joArticulo
			.Where(New TField("EVDA", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			.Where(New TField("EVDA", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
		End With

		With _Query
			.Selected(CampoPeriodo)
			' Unlike the weekly report, rows come straight from the daily statistics table, with
			' no pre-aggregated subquery.
			.From(New TFrom("Estadistica_Vta_Dia_Articulo", "EVDA", True))
			.From(joSucursal)
			.From(joArticulo)

			.Where(New TField("EVDA", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

			.Where(New TField("EVDA", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
			.Where(New TField("EVDA", "Fecha_Id"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

			.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(0))

			' This drops articles flagged as external services for the company. The subquery is
			' built as text with the company number written into it.
			.Where(New TField("EVDA", "Articulo_Id"), OperadoresFiltros.No_En, New TField("", "Select " + "Articulo_Id " +
																						 "From dbo.Articulo " +
																						 "Where Emp_Id = " & _Param.Empresa & " And " +
																						 "Articulo_Servicio_Externo = 1"))

			.Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

			' Grouping by branch id and name gives one total line per branch.
			.GroupBy("S", "Suc_Id") ' En GroupBy no es necesario indicar el Alias antes del nombre de la Tabla o Campo
			.GroupBy("S", "Suc_Nombre")
			.OrdenBy(New TField("S", "Suc_Id"), TipoOrden.Ascendente)
		End With

	End Sub

	' Cargar las tablas necesarias con los datos obtenidos de la consulta y en el orden
	' deseado, para que se muestre en el Reporte, respetando los nombres dados en el
	' Diseño del Reporte (Método Generar_Diseño).
	Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
		' A missing result table leaves _Datos unchanged.
		If IsNothing(Dt) Then Exit Sub

		' Nombre correcto de Tabla para el Modelo de Objetos del Dataset
		Dt.TableName = "VentasTotales"

		_Datos.Tables.Add(GenerarEncabezado(Dt))
	End Sub

	''' <summary>
	''' Dt.Copy replaces the empty named table, so the returned table keeps the name VentasTotales
	''' set on Dt along with its rows.
	''' </summary>
	Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
		Dim dt_Encabezado As New DataTable("VentasTotales")
		dt_Encabezado = Dt.Copy

		Return dt_Encabezado
	End Function

End Class
