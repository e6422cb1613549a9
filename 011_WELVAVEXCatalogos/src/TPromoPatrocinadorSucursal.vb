' Keeps the set of branches (Suc_Id) that a sponsor promotion coupon applies to, in table
' Promocion_Patrocinador_Cupon_Sucursal. Callers set Col.Promocion_Id and Col.Sucursal_Id, which
' Insert and Remove turn into one link row. Remove first reads the row's identity and records it
' in Bit_Tabla_Borrar before it deletes the row. Insertar_Lista_Sucursal brings the stored links
' in line with a list of entries that carry an Activo flag. It uses ListDetalle_Sucursal to test
' whether each link exists, then calls Insert or Remove through the shared Col.
Option Strict Off
Option Explicit On

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Public Class TPromoPatrocinadorSucursal
	Inherits TManagerTable
	
	''' <summary>
	''' Key record shared by every method. Promocion_Id maps to the column
	''' Promocion_Patrocinador_Cupon_Id and Sucursal_Id maps to Suc_Id.
	''' </summary>
	Private _Cols As New TRegPromoPatrocinadorSucursal
	Private _Bitacora As New TBitacoraSQL
	
	Public Sub New(ByVal pConexion As Acceso_Generico)
		MyBase.New(pConexion)
	End Sub
	
	Public Property Col() As TRegPromoPatrocinadorSucursal
		Get
			Return _Cols
		End Get
		Set(ByVal Value As TRegPromoPatrocinadorSucursal)
			_Cols = Value
		End Set
	End Property
	
	Protected Overrides Function GetNext_Identity() As Long
	End Function
	
	''' <summary>
	''' Writes only the promotion, the branch and the current time. Emp_Id is not part of this
	''' insert.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try
			Dim _InsertSQL As New TInsert(_Transaccion.Conexion)
			_InsertSQL.Table = "Promocion_Patrocinador_Cupon_Sucursal"
			
			'Campos
			_InsertSQL.Into("Promocion_Patrocinador_Cupon_Id", New TValue(_Cols.Promocion_Id))
			_InsertSQL.Into("Suc_Id", New TValue(_Cols.Sucursal_Id))
			_InsertSQL.Into("Promocion_Fec_Actualizacion", New TValue(Now))
			If _InsertSQL.Execute() Then
				Return True
			Else
				Save_Msg(Me, _InsertSQL.MSG_Error, "Insert")
				_MsgError = _InsertSQL.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	
	Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
	End Function
	
	Public Overrides Function ListKey() As Boolean
	End Function
	
	Public Overrides Function Modify() As Boolean
	End Function
	
	Protected Overrides Sub Record_Load()
	End Sub
	
	''' <summary>
	''' Works in a fixed order: look up the row's identity, log it, then delete. If the log insert
	''' fails, it throws into the Catch, so the delete is never attempted and False is returned.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try
			' A fresh DataSet makes sure Tables(0) below is this query's result.
			_Data = New DataSet
			'declaracion y asignacion de los objetos Query 
			Dim _QueryDelete As New TQuery(_Transaccion.Conexion)
			_QueryDelete.Selected(New TField("Promocion_Patrocinador_Cupon_Sucursal_Id"))
			_QueryDelete.From(New TFrom("Promocion_Patrocinador_Cupon_Sucursal", True))
			_QueryDelete.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
			_QueryDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal_Id))
			Dim _HID_LI_Id As Integer = 0
			If _QueryDelete.Open Then
				If _QueryDelete.RowCount > 0 Then
					_Eof = False
					_Data.Tables.Add(_QueryDelete.Data)
					With _Data.Tables(0).Rows(0)
						' Only the identity of the first matching row is taken for the log entry.
						_HID_LI_Id = CInt(.Item("Promocion_Patrocinador_Cupon_Sucursal_Id"))
					End With
				Else
					' With no matching row, Col is cleared through Initialize and nothing is
					' logged or deleted.
					_Eof = True
					_MsgError = "No hay datos"
					Col.Initialize()
					Return False
				End If
			Else
				Save_Msg(Me, _QueryDelete.MSG_Error, "ListKey")
				_MsgError = _QueryDelete.MSG_Error
				Return False
			End If
			'Se Almacena en Bitacora de Tablas Borradas el Identity borrado
			Dim _InsertSQL As New TInsert(_Transaccion.Conexion)
			_InsertSQL.Table = "Bit_Tabla_Borrar"
			_InsertSQL.Into("Tabla_Nombre", New TValue("Promocion_Patrocinador_Cupon_Sucursal"))
			_InsertSQL.Into("Consecutivo", New TValue(_HID_LI_Id))
			_InsertSQL.Into("Tabla_Fec_Borra", New TValue(Now))
			If Not _InsertSQL.Execute() Then
				Throw New Exception(_InsertSQL.MSG_Error)
			End If
			Dim _DeleteSQL As New TDelete(_Transaccion.Conexion)
			_DeleteSQL.Table = "Promocion_Patrocinador_Cupon_Sucursal"
			_DeleteSQL.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
			_DeleteSQL.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal_Id))
			If _DeleteSQL.Execute() Then
				Return True
			Else
				Save_Msg(Me, _DeleteSQL.MSG_Error, "Remove")
				_MsgError = _DeleteSQL.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	
	
	''' <summary>
	''' Lists every branch link of Col.Promocion_Id, whatever Col.Sucursal_Id holds. It returns
	''' Nothing on failure and an empty list when no rows match.
	''' </summary>
	Public Function Lista_Localizacion() As List(Of TRegPromoPatrocinadorSucursal)
		Try
			Dim _Query As New TQuery(_Transaccion.Conexion)
			Dim _Col As New List(Of TRegPromoPatrocinadorSucursal)
			
			_Query.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Sucursal_Id", "Id"))
			_Query.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Id", "PromoId"))
			_Query.Selected(New TField("A", "Suc_ID", "Suc_Id"))
			_Query.From(New TFrom("Promocion_Patrocinador_Cupon_Sucursal", "A", True))
			_Query.Where(New TField("A", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
			If _Query.Open Then
				' The keys "Id", "PromoId" and "Suc_Id" are the aliases chosen in the Selected
				' calls above.
				_Col = (From A As Object In _Query.Data.Rows Select New TRegPromoPatrocinadorSucursal With {.Id = A("Id"), .Promocion_Id = A("PromoId"), .Sucursal_Id = A("Suc_Id")}).ToList
			Else
				Throw New Exception(_Query.MSG_Error)
			End If
			Return _Col
		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return Nothing
		End Try
	End Function
	
	''' <summary>
	''' Returns True only when the query opens and finds at least one row. A failed query or an
	''' exception is raised to the caller, so it is not handled as a missing
	''' link.
	''' </summary>
	Private Function ListDetalle_Sucursal(ByVal pPromocion_Id As Long, ByVal pSuc_Id As Long) As Boolean
		Try
			Dim _Query As New TQuery(_Transaccion.Conexion)
			_Query.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Id"))
			_Query.Selected(New TField("A", "Suc_Id"))
			_Query.Selected(New TField("A", "Promocion_Fec_Actualizacion"))
			_Query.From(New TFrom("Promocion_Patrocinador_Cupon_Sucursal", "A", True))
			_Query.Where(New TField("A", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(pPromocion_Id))
			_Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
			If _Query.Open Then
				If _Query.RowCount > 0 Then
					Return True
				End If
			Else
				Throw New Exception(_Query.MSG_Error)
			End If
			' Reached when the query opens but returns zero rows.
			Return False
		Catch ex As Exception
			Throw
		End Try
	End Function
	
	''' <summary>
	''' Applies each entry as follows. An active entry with no stored link is inserted, and an
	''' inactive entry with a stored link is removed. For example, an entry with Promocion_Id 5,
	''' Sucursal_Id 2 and Activo False deletes an existing 5/2 link. An active entry that is already
	''' stored, or an inactive one that is absent, changes nothing. The first failure stops the loop
	''' and leaves earlier changes in place.
	''' </summary>
	Public Function Insertar_Lista_Sucursal(ByVal pListaSuc As List(Of TRegPromoPatrocinadorSucursal)) As Boolean
		Try
			For Each row As TRegPromoPatrocinadorSucursal In pListaSuc
				' A failed lookup throws from ListDetalle_Sucursal and lands in this method's
				' Catch, which returns False.
				If Not ListDetalle_Sucursal(row.Promocion_Id, row.Sucursal_Id) Then
					If row.Activo Then
						Me.Col.Promocion_Id = row.Promocion_Id
						Me.Col.Sucursal_Id = row.Sucursal_Id
						If Not Insert() Then Throw New Exception(_MsgError)
					End If
				Else
					If Not row.Activo Then
						Me.Col.Promocion_Id = row.Promocion_Id
						Me.Col.Sucursal_Id = row.Sucursal_Id
						Me.Col.Emp_Id = row.Emp_Id
						If Not Remove() Then Throw New Exception(_MsgError)
					End If
				End If
			Next
			Return True
		Catch ex As Exception
			_MsgError = ex.Message
			Return False
		End Try
	End Function
End Class
