' Maps the table Servicio_Externo_Bitacora_Actualizacion onto the TManagerTable framework, with
' the public Col record carrying one row's values. Insert, Modify and Remove each build a TInsert,
' TUpdate or TDelete statement from Col on the connection of the inherited _Transaccion. ListKey
' reads one row by Col.Bitacora_Id and copies it back into Col through Record_Load, while List
' loads all rows of one company into the inherited _Data and leaves Col reset. Every public
' operation returns True on success; on any exception it passes the message to Save_Msg, keeps it
' in _MsgError and returns False instead of throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TServicioExternoBitacoraActualizacion
    Inherits WELVAVEX.AccesoTablas.TManagerTable
	''' <summary>
	''' Record that every statement reads its values from and that ListKey fills; assigning Col
	''' replaces this object, so the methods then work on the caller's instance.
	''' </summary>
	Private _Cols As WELVAVEX.AccesoTablas.TRegServicioExternoBitacoraActualizacion 
Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
	MyBase.New(pConexion)
	' Created here so that Col holds a record as soon as the object exists, before any call fills
	' or reads it.
	_Cols = New WELVAVEX.AccesoTablas.TRegServicioExternoBitacoraActualizacion 
End Sub
Public Property [Col]() As WELVAVEX.AccesoTablas.TRegServicioExternoBitacoraActualizacion 
	Get
            Return _Cols
	End Get
	Set(ByVal value As WELVAVEX.AccesoTablas.TRegServicioExternoBitacoraActualizacion)
          _Cols = Value
	End Set
End Property
Public Overrides Function Insert() As Boolean 
	Try
		Dim TSQL As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
		With TSQL
		 	.Table = "Servicio_Externo_Bitacora_Actualizacion" 
			' Bitacora_Id is not written here. Modify, Remove and ListKey still find the row
			' by it.
			.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
			.Into("Autorizador_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Autorizador_Id))
			.Into("Servicio_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Servicio_Id))
			.Into("Proceso_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Proceso_Id))
			.Into("Proceso_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Proceso_Nombre))
			.Into("Proceso_Estado", New WELVAVEX.AccesoDatos.TValue(_Cols.Proceso_Estado))
			.Into("Proceso_Mensaje", New WELVAVEX.AccesoDatos.TValue(_Cols.Proceso_Mensaje))
			' The insertion time comes from the clock at the moment of the call, so any
			' Proceso_Fec_Insercion set in Col is ignored here.
			.Into("Proceso_Fec_Insercion", New WELVAVEX.AccesoDatos.TValue(Now()))
               ' A failed Execute is turned into an exception so that its message goes through
               ' the same catch block that saves it and returns False.
               If .Execute() Then
                    Return True	
               Else
			    Throw New System.Exception(.MSG_Error)
               End If
		End With
	Catch ex As Exception
		Save_Msg(Me, ex.Message, ex.Source) 
		Me._MsgError = ex.Message
		Return False
	End Try
End Function

Public Overrides Function Modify() As Boolean
	Try
		Dim TSQL As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
		With TSQL
		 	.Table = "Servicio_Externo_Bitacora_Actualizacion" 
			' Emp_Id is rewritten like the other columns, so a Modify with a different Emp_Id in
			' Col moves the row to that company and changes which List call returns it.
			.SetValue("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
			.SetValue("Autorizador_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Autorizador_Id))
			.SetValue("Servicio_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Servicio_Id))
			.SetValue("Proceso_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Proceso_Id))
			.SetValue("Proceso_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Proceso_Nombre))
			.SetValue("Proceso_Estado", New WELVAVEX.AccesoDatos.TValue(_Cols.Proceso_Estado))
			.SetValue("Proceso_Mensaje", New WELVAVEX.AccesoDatos.TValue(_Cols.Proceso_Mensaje))
			' Only the row with the current Bitacora_Id is changed. Every other column but
			' Proceso_Fec_Insercion, which keeps the time the row was inserted, is replaced by
			' the values in Col.
			.Where(New WELVAVEX.AccesoDatos.TField("Bitacora_Id"),WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,New WELVAVEX.AccesoDatos.TValue(_Cols.Bitacora_Id))
			If .Execute() Then
				Return True
			Else
				Throw New System.Exception(.MSG_Error)
			End If
		End With
	Catch ex As Exception
		Save_Msg(Me, ex.Message, ex.Source) 
		Me._MsgError = ex.Message
		Return False
	End Try
End Function

Public Overrides Function Remove() As Boolean
       Try
           Dim TSQL As New TDelete(Me._Transaccion.Conexion)
           With TSQL
            	.Table = "Servicio_Externo_Bitacora_Actualizacion" 
			' Only Bitacora_Id is read from Col; the other fields have no effect on which row is
			' deleted.
			.Where(New TField("Bitacora_Id"),OperadoresFiltros.Igual,New TValue(_Cols.Bitacora_Id))
			If .Execute() Then
				Return True
               Else
                   Throw New System.Exception(.MSG_Error)
               End If
           End With
       Catch ex As Exception
           Save_Msg(Me, ex.Message, ex.Source)
           Me._MsgError = ex.Message
           Return False
       End Try
   End Function

Public Overrides Function ListKey() As Boolean
       Try
           Dim TSQL As New TQuery(Me._Transaccion.Conexion)
           With TSQL
				.Selected(New TField("A", "Emp_Id"))
				.Selected(New TField("A", "Autorizador_Id"))
				.Selected(New TField("A", "Servicio_Id"))
				.Selected(New TField("A", "Proceso_Id"))
				.Selected(New TField("A", "Proceso_Nombre"))
				.Selected(New TField("A", "Proceso_Estado"))
				.Selected(New TField("A", "Proceso_Mensaje"))
				.Selected(New TField("A", "Proceso_Fec_Insercion"))
				.From(New TFrom("Servicio_Externo_Bitacora_Actualizacion", "A", True))
			' The filter field carries no alias, which still resolves because the query reads from
			' a single table.
			.Where(New TField("Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))
			If .Open Then 
				If .RowCount > 0 Then
					_Eof = False
					' Record_Load reads only Tables(0) row 0, so the base data is cleared
					' before this result is added.
					MyBase.Clear()
					_Data.Tables.Add(.Data)
					Record_Load()
					Return True
				Else
					' Initialize resets Col, so the caller must set Bitacora_Id again before
					' retrying ListKey or calling Modify or Remove.
					_Eof = True
					_MsgError = "No hay datos"
					_Cols.Initialize()
					Return false
				End If
			Else
                   Throw New System.Exception(.MSG_Error)
               End If
           End With
       Catch ex As Exception
           Save_Msg(Me, ex.Message, ex.Source)
           Me._MsgError = ex.Message
           Return False
       End Try
   End Function

   Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
       Try
           Dim TSQL As New TQuery(Me._Transaccion.Conexion)
           With TSQL
				.Selected(New TField("A", "Bitacora_Id"))
				.Selected(New TField("A", "Emp_Id"))
				.Selected(New TField("A", "Autorizador_Id"))
				.Selected(New TField("A", "Servicio_Id"))
				.Selected(New TField("A", "Proceso_Id"))
				.Selected(New TField("A", "Proceso_Nombre"))
				.Selected(New TField("A", "Proceso_Estado"))
				.Selected(New TField("A", "Proceso_Mensaje"))
				.Selected(New TField("A", "Proceso_Fec_Insercion"))
				.From(New TFrom("Servicio_Externo_Bitacora_Actualizacion", "A", True))
			' Param.Empresa is the only filter applied, so every row of that company is returned,
			' in whatever order the query gives.
			.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
			If .Open Then
				' An empty result still counts as success: with 0 rows _Eof becomes True and the
				' method returns True, so callers must check _Eof rather than the return value to
				' detect no data.
				_Eof = (.RowCount <= 0)
				MyBase.Clear()
				_Data.Tables.Add(.Data)
				_MsgError = ""
				' Col is reset rather than loaded, so after List the rows are read from _Data and
				' not from Col.
				_Cols.Initialize()
				Return True
			Else
                   Throw New System.Exception(.MSG_Error)
               End If
           End With
       Catch ex As Exception
           Save_Msg(Me, ex.Message, ex.Source)
           Me._MsgError = ex.Message
           Return False
       End Try
   End Function

Protected Overrides Sub Record_Load()
	' The key is kept aside because Initialize clears it and the ListKey query does not select
	' Bitacora_Id, so without this Col would lose the key it was loaded by.
	Dim vKey As New WELVAVEX.AccesoTablas.TRegServicioExternoBitacoraActualizacion
	vKey.Bitacora_Id = _Cols.Bitacora_Id
	_Cols.Initialize() 
	_Cols.Bitacora_Id = vKey.Bitacora_Id
		Dim rTable As System.Data.DataRow 
	' Any null in these columns makes CType throw, because DBNull cannot be converted to
	' Integer, String or Date.
	rTable = _Data.Tables(0).Rows(0)
       _Cols.Emp_Id = Ctype(rTable("Emp_Id"), Integer)
	_Cols.Autorizador_Id = Ctype(rTable("Autorizador_Id"), Integer)
	_Cols.Servicio_Id = Ctype(rTable("Servicio_Id"), Integer)
	_Cols.Proceso_Id = Ctype(rTable("Proceso_Id"), Integer)
	_Cols.Proceso_Nombre = Ctype(rTable("Proceso_Nombre"), String)
	_Cols.Proceso_Estado = Ctype(rTable("Proceso_Estado"), String)
	_Cols.Proceso_Mensaje = Ctype(rTable("Proceso_Mensaje"), String)
	_Cols.Proceso_Fec_Insercion = Ctype(rTable("Proceso_Fec_Insercion"), Date)
       rTable = Nothing 
End Sub

''' <summary>
''' Returns the constant 1 without consulting the table.
''' </summary>
Protected Overrides Function GetNext_Identity() As Long
       Return 1
End Function

End Class
