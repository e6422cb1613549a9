' Reads rows of the Exp_Orden_Detalle_Descuento_Par table through the TQuery builder, using the
' values held in the shared _Cols record as filters. ListKey filters on five key columns and
' stores the result in the inherited _Data set. Record_Load then copies the first row back into
' _Cols. Lista filters more loosely and returns every matching row as a new list without touching
' _Cols. Callers set the filter fields on Col before calling either method. On failure the message
' is saved through MENSAJES.Metodos.Save_Msg and kept in _MsgError.
Option Strict Off
Option Explicit On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data

Public Class TExp_Orden_Detalle_Descuento_Par
    Inherits TManagerTable


	''' <summary>
	''' Serves both as the filter input for the queries and as the output that ListKey loads.
	''' </summary>
	Private _Cols As TRegExp_Orden_Detalle_Descuento_Par
	Public Sub New(ByVal pConexion As Acceso_Generico)
		MyBase.New(pConexion)
		_Cols = New TRegExp_Orden_Detalle_Descuento_Par
	End Sub

	''' <summary>
	''' Replacing the record changes which values later queries filter on and where ListKey writes
	''' its result.
	''' </summary>
	Overloads Property Col() As TRegExp_Orden_Detalle_Descuento_Par
		Get
			Return _Cols
		End Get
		Set(ByVal Value As TRegExp_Orden_Detalle_Descuento_Par)
			_Cols = Value
		End Set
	End Property


	''' <summary>
	''' Returns True only when at least one row matches. With zero rows it sets _Eof, stores "No hay
	''' datos" and reinitializes _Cols, so the filter values the caller set are lost. A failed query
	''' leaves _Eof and _Cols unchanged.
	''' </summary>
	Overrides Function ListKey() As Boolean
		Try
			Dim Qry As New TQuery(_Transaccion.Conexion)

			Qry.Selected(New TField("A", "Emp_Id"))
			Qry.Selected(New TField("A", "CC_Id"))
			Qry.Selected(New TField("A", "Orden_Id"))
			Qry.Selected(New TField("A", "Suc_Id"))
			Qry.Selected(New TField("A", "Articulo_Id"))
			Qry.Selected(New TField("A", "Detalle_Id"))
			Qry.Selected(New TField("A", "Descuento_Id"))
			Qry.Selected(New TField("A", "Descuento_Nombre"))
			Qry.Selected(New TField("A", "Descuento_Monto"))
			Qry.Selected(New TField("A", "Descuento_Porcentaje"))
			Qry.Selected(New TField("A", "Tipo_Id"))
			Qry.Selected(New TField("A", "Descuento_Origen"))

			Qry.From(New TFrom("Exp_Orden_Detalle_Descuento_Par", "A", True))

			' Detalle_Id and Descuento_Id are not filtered, so several rows can match, but only
			' the first one is copied into _Cols.
			Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			Qry.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
			Qry.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
			Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

			If Qry.Open() Then
				If Qry.RowCount > 0 Then
					_Eof = False
					' Record_Load reads _Data.Tables(0), so the set is cleared first to make the
					' freshly queried table the one that gets read.
					Clear()
					_Data.Tables.Add(Qry.Data)
					Record_Load()
					Return True
				Else
					_Eof = True
					_MsgError = "No hay datos"
					_Cols.Initialize()
					Return False
				End If
			Else
				MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
				_MsgError = Qry.MSG_Error
				Return False
			End If
		Catch ex As Exception
			MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
			_MsgError = ex.Message
			Return False
		End Try

	End Function

	''' <summary>
	''' Has three distinct outcomes: a filled list, an empty list when nothing matches, and Nothing
	''' when the query fails or throws. Callers must check for Nothing separately.
	''' </summary>
	Function Lista() As List(Of TRegExp_Orden_Detalle_Descuento_Par)
		Try
			Dim Qry As New TQuery(_Transaccion.Conexion)

			With Qry

				.Selected(New TField("A", "Emp_Id"))
				.Selected(New TField("A", "CC_Id"))
				.Selected(New TField("A", "Orden_Id"))
				.Selected(New TField("A", "Suc_Id"))
				.Selected(New TField("A", "Articulo_Id"))
				.Selected(New TField("A", "Detalle_Id"))
				.Selected(New TField("A", "Descuento_Id"))
				.Selected(New TField("A", "Descuento_Nombre"))
				.Selected(New TField("A", "Descuento_Monto"))
				.Selected(New TField("A", "Descuento_Porcentaje"))
				.Selected(New TField("A", "Tipo_Id"))
				.Selected(New TField("A", "Descuento_Origen"))

				.From(New TFrom("Exp_Orden_Detalle_Descuento_Par", "A", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				' An Orden_Id of 0 or less drops the order filter. For example, Orden_Id = 0
				' returns the discounts of every order for the given Emp_Id and CC_Id. Suc_Id and
				' Articulo_Id are never used as filters here.
				If _Cols.Orden_Id > 0 Then
					.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
				End If
				.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))

			End With

			If Qry.Open() Then

				If Qry.Data.Rows.Count > 0 Then

					' Builds a fresh record for each DataRow with Option Strict Off allowing the
					' implicit conversion of each column value.
					Return (From dr In Qry.Data.Rows Select New TRegExp_Orden_Detalle_Descuento_Par With
						{
						.Emp_Id = dr("Emp_Id"),
						.Suc_Id = dr("Suc_Id"),
						.Orden_Id = dr("Orden_Id"),
						.CC_Id = dr("CC_Id"),
						.Articulo_Id = dr("Articulo_Id"),
						.Detalle_Id = dr("Detalle_Id"),
						.Descuento_Id = dr("Descuento_Id"),
						.Descuento_Nombre = dr("Descuento_Nombre"),
						.Descuento_Monto = dr("Descuento_Monto"),
						.Descuento_Porcentaje = dr("Descuento_Porcentaje"),
						.Tipo_Id = dr("Tipo_Id"),
						.Descuento_Origen = dr("Descuento_Origen")
						}).ToList()

				Else

					Return (New List(Of TRegExp_Orden_Detalle_Descuento_Par))

				End If

			Else

				MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "Lista")
				_MsgError = Qry.MSG_Error

				Return Nothing

			End If

		Catch ex As Exception
			MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
			_MsgError = ex.Message

			Return Nothing

		End Try


	End Function


	''' <summary>
	''' Expects _Data.Tables(0) to hold at least one row, which ListKey checks before calling it.
	''' Initialize runs first so no value from an earlier load remains.
	''' </summary>
	Protected Overrides Sub Record_Load()

		Dim dr As DataRow

		_Cols.Initialize()

		dr = _Data.Tables(0).Rows(0)

		_Cols.Emp_Id = dr("Emp_Id")
		_Cols.Suc_Id = dr("Suc_Id")
		_Cols.Orden_Id = dr("Orden_Id")
		_Cols.CC_Id = dr("CC_Id")
		_Cols.Articulo_Id = dr("Articulo_Id")
		_Cols.Detalle_Id = dr("Detalle_Id")
		_Cols.Descuento_Id = dr("Descuento_Id")
		_Cols.Descuento_Nombre = dr("Descuento_Nombre")
		_Cols.Descuento_Monto = dr("Descuento_Monto")
		_Cols.Descuento_Porcentaje = dr("Descuento_Porcentaje")
		_Cols.Tipo_Id = dr("Tipo_Id")
		_Cols.Descuento_Origen = dr("Descuento_Origen")

		dr = Nothing

	End Sub


End Class
