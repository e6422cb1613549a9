' Keeps the links between a promotion and its articles in table Promocion_Patrocinador_Articulo,
' using the connection of the inherited _Transaccion. The caller fills Col with Emp_Id,
' Promocion_Id and Articulo_Id before calling Insert, Remove or Lista, because each of them reads
' its keys from that one shared record. Insertar_Lista_Articulo copies each list entry into the
' same record and then calls Insert. Failures come back as a False or Nothing result with
' _MsgError set, not as exceptions.
Option Strict Off
Option Explicit On

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Public Class TPromoPatrocinadorArt
	Inherits TManagerTable
	
	''' <summary>
	''' Shared key record read by Insert, Remove and Lista. Insertar_Lista_Articulo overwrites it
	''' for each row, so after a batch it holds the values of the last row processed.
	''' </summary>
	Private _Cols As New TRegPromoPatrocinadorArt
	Private _Bitacora As New TBitacoraSQL
	
	Public Sub New(ByVal pConexion As Acceso_Generico)
		MyBase.New(pConexion)
	End Sub
	
	Public Property Col() As TRegPromoPatrocinadorArt
		Get
			Return _Cols
		End Get
		Set(ByVal Value As TRegPromoPatrocinadorArt)
			_Cols = Value
		End Set
	End Property
	
	Protected Overrides Function GetNext_Identity() As Long
	End Function
	
	''' <summary>
	''' Writes one link row from the three keys in _Cols and stamps Promocion_Fec_Actualizacion with
	''' the current local time.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try
			Dim _InsertSQL As New TInsert(_Transaccion.Conexion)
			_InsertSQL.Table = "Promocion_Patrocinador_Articulo"
			
			'Campos
			_InsertSQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
			_InsertSQL.Into("Promocion_Id", New TValue(_Cols.Promocion_Id))
			_InsertSQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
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
	''' The three filters are combined, so only the link for this article in this promotion of this
	''' company is targeted.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try
			Dim _DeleteSQL As New TDelete(_Transaccion.Conexion)
			_DeleteSQL.Table = "Promocion_Patrocinador_Articulo"
			_DeleteSQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			_DeleteSQL.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
			_DeleteSQL.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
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
	''' Returns the article links for the Emp_Id and Promocion_Id held in _Cols. The result is an
	''' empty list when nothing matches and Nothing when the query fails.
	''' </summary>
	Public Function Lista() As List(Of TRegPromoPatrocinadorArt)
		Try
			Dim _Query As New TQuery(_Transaccion.Conexion)
			Dim _Col As New List(Of TRegPromoPatrocinadorArt)
			
			_Query.Selected(New TField("A", "Promocion_Id", "Id"))
			_Query.Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
			_Query.From(New TFrom("Promocion_Patrocinador_Articulo", "A", True))
			_Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			_Query.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
			If _Query.Open Then
				' Promocion_Id is read through the alias "Id" given in the first Selected call, so
				' the alias and this key must change together. Emp_Id is not copied into the
				' returned records.
				_Col = (From A As Object In _Query.Data.Rows Select New TRegPromoPatrocinadorArt With {.Promocion_Id = A("Id"), .Articulo_Id = A("Articulo_Id")}).ToList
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
	''' Inserts the rows in list order and stops at the first failure. Rows already inserted are not
	''' undone here. An empty list returns True.
	''' </summary>
	Public Function Insertar_Lista_Articulo(ByVal pListaArt As List(Of TRegPromoPatrocinadorArt)) As Boolean
		Try
			For Each row As TRegPromoPatrocinadorArt In pListaArt
				_Cols.Articulo_Id = row.Articulo_Id
				_Cols.Promocion_Id = row.Promocion_Id
				_Cols.Emp_Id = row.Emp_Id
				' Insert has already set _MsgError. Throwing it sends the same message into the
				' Catch, which ends the loop.
				If Not Insert() Then Throw New Exception(_MsgError)
			Next
			Return True
		Catch ex As Exception
			_MsgError = ex.Message
			Return False
		End Try
	End Function
End Class
