' Maps rows of the Exp_Ubicacion table to and from a single TRegUbicacion record held in Col,
' using the TInsert, TUpdate, TDelete and TQuery builders on the connection of the inherited
' _Transaccion. The write methods take their values from Col and pick their row by the pair Emp_Id
' and Ubicacion_Id. The read methods fill the inherited _Data set, and ListKey then copies the
' first row back into Col through Record_Load. Insert asks GetNext_Identity for a fresh numeric
' id, so Col.Emp_id must already be set. Each Boolean method reports failure by returning False,
' logging through Save_Msg and keeping the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Public Class TUbicacion
  Inherits TManagerTable
  ''' <summary>
  ''' Record shared by all methods: writes read their values and key from it, ListKey and
  ''' Record_Load overwrite it, and List and an empty ListKey reset it with Initialize.
  ''' </summary>
  Private _Cols As New TRegUbicacion()
  ''' <summary>
  ''' Only Remove touches this object, setting its Concepto to the runtime class name.
  ''' </summary>
  Private _Bitacora As New TBitacoraSQL()
  Public Sub New(ByVal pConexion As Acceso_Generico)
    MyBase.New(pConexion)
  End Sub
  ''' <summary>
  ''' Replacing the record through the setter changes the key and values that every later Insert,
  ''' Modify, Modify_Coordenadas, Remove or ListKey uses.
  ''' </summary>
  Public Property Col() As TRegUbicacion
    Get
      Return _Cols
    End Get
    Set(ByVal value As TRegUbicacion)
      _Cols = value
    End Set
  End Property

  ''' <summary>
  ''' Latitud, Longitud and Ubicacion_Telefono are not written here. The update stamp comes from the
  ''' local clock, not from Col. If GetNext_Identity throws, the catch below logs it and Insert
  ''' returns False.
  ''' </summary>
  Public Overrides Function Insert() As Boolean
    Try
      Dim Ocmd As New TInsert(_Transaccion.Conexion)
      Ocmd.Table = "Exp_Ubicacion"
      ' The id is assigned before the insert is built, so after a successful Insert the new id
      ' remains in Col. GetNext_Identity returns 1 when its query finds no maximum and throws
      ' when it fails to open.
      _Cols.Ubicacion_Id = CStr(GetNext_Identity())
      Ocmd.Into("Emp_Id", New TValue(_Cols.Emp_id))
      Ocmd.Into("Ubicacion_Id", New TValue(_Cols.Ubicacion_Id))
      Ocmd.Into("Ubicacion_Localidad", New TValue(_Cols.Ubicacion_Localidad))
      Ocmd.Into("Ubicacion_Nombre", New TValue(_Cols.Ubicacion_Nombre))
      Ocmd.Into("Ubicacion_Num_Localidad", New TValue(_Cols.Ubicacion_Num_Localidad))
      Ocmd.Into("Nivel1_Id", New TValue(_Cols.Nivel1_Id))
      Ocmd.Into("Nivel2_Id", New TValue(_Cols.Nivel2_Id))
      Ocmd.Into("Nivel3_Id", New TValue(_Cols.Nivel3_Id))
      Ocmd.Into("Ubicacion_Barrio", New TValue(_Cols.Ubicacion_Barrio))
      Ocmd.Into("Color_Id", New TValue(_Cols.Color_Id))
      Ocmd.Into("Ubicacion_Lado", New TValue(_Cols.Ubicacion_Lado))
      Ocmd.Into("Ubicacion_Senas", New TValue(_Cols.Ubicacion_Senas))
      Ocmd.Into("CC_Id", New TValue(_Cols.CC_Id))
      Ocmd.Into("Zona_Id", New TValue(_Cols.Zona_Id))
      Ocmd.Into("Ubicacion_Observaciones", New TValue(_Cols.Ubicacion_Observaciones))
      Ocmd.Into("Ubicacion_Ultima_Orden", New TValue(_Cols.Ubicacion_Ultima_Orden))
      Ocmd.Into("Ubicacion_Ultimo_CI", New TValue(_Cols.Ubicacion_Ultimo_CI))
      Ocmd.Into("Ubicacion_Ultimo_RFC", New TValue(_Cols.Ubicacion_Ultimo_RFC))
      ' Now is read when the command is built, so the stamp is the client's local time.
      Ocmd.Into("Ubicacion_Fec_Actualizacion", New TValue(Now))
      If Ocmd.Execute Then
        Return True
      End If
      ' The error is logged with the method name as its source and kept in _MsgError for the
      ' caller.
      Call Save_Msg(Me, Ocmd.MSG_Error, NameOf(Insert))
      _MsgError = Ocmd.MSG_Error

    Catch ex As Exception
      Call Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Emp_Id and Ubicacion_Id appear only in the WHERE clause, so a row's key cannot change here.
  ''' Coordinates, telephone and Ubicacion_Fec_Actualizacion are left as they are, unlike in Insert,
  ''' which stamps the date.
  ''' </summary>
  Public Overrides Function Modify() As Boolean
    Try
      Dim Ocmd As New TUpdate(_Transaccion.Conexion)
      Ocmd.Table = "Exp_Ubicacion"

      Ocmd.SetValue("Ubicacion_Localidad", New TValue(_Cols.Ubicacion_Localidad))
      Ocmd.SetValue("Ubicacion_Num_Localidad", New TValue(_Cols.Ubicacion_Num_Localidad))
      Ocmd.SetValue("Nivel1_Id", New TValue(_Cols.Nivel1_Id))
      Ocmd.SetValue("Nivel2_Id", New TValue(_Cols.Nivel2_Id))
      Ocmd.SetValue("Nivel3_Id", New TValue(_Cols.Nivel3_Id))
      Ocmd.SetValue("Ubicacion_Barrio", New TValue(_Cols.Ubicacion_Barrio))
      Ocmd.SetValue("Ubicacion_Nombre", New TValue(_Cols.Ubicacion_Nombre))
      Ocmd.SetValue("Color_Id", New TValue(_Cols.Color_Id))
      Ocmd.SetValue("Ubicacion_Lado", New TValue(_Cols.Ubicacion_Lado))
      Ocmd.SetValue("Ubicacion_Senas", New TValue(_Cols.Ubicacion_Senas))
      Ocmd.SetValue("CC_Id", New TValue(_Cols.CC_Id))
      Ocmd.SetValue("Zona_Id", New TValue(_Cols.Zona_Id))
      Ocmd.SetValue("Ubicacion_Observaciones", New TValue(_Cols.Ubicacion_Observaciones))
      Ocmd.SetValue("Ubicacion_Ultima_Orden", New TValue(_Cols.Ubicacion_Ultima_Orden))
      Ocmd.SetValue("Ubicacion_Ultimo_CI", New TValue(_Cols.Ubicacion_Ultimo_CI))
      Ocmd.SetValue("Ubicacion_Ultimo_RFC", New TValue(_Cols.Ubicacion_Ultimo_RFC))
      ' The two conditions together form the key. Without Emp_Id the same id would be updated in
      ' every company; without Ubicacion_Id every location of the company would be updated.
      Ocmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
      Ocmd.Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Id))
      If Ocmd.Execute Then
        Return True
      End If
      Call Save_Msg(Me, Ocmd.MSG_Error, NameOf(Modify))
      _MsgError = Ocmd.MSG_Error
    Catch ex As Exception
      Call Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Writes only Latitud and Longitud for the keyed row, so coordinates can be saved without
  ''' resending the columns that Modify sets.
  ''' </summary>
  Public Function Modify_Coordenadas() As Boolean
    Try
      Dim Ocmd As New TUpdate(_Transaccion.Conexion)
      Ocmd.Table = "Exp_Ubicacion"

      Ocmd.SetValue("Latitud", New TValue(_Cols.Latitud))
      Ocmd.SetValue("Longitud", New TValue(_Cols.Longitud))

      Ocmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
      Ocmd.Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Id))
      If Ocmd.Execute Then
        Return True
      End If
      Call Save_Msg(Me, Ocmd.MSG_Error, NameOf(Modify))
      _MsgError = Ocmd.MSG_Error
    Catch ex As Exception
      Call Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
    End Try
    Return False
  End Function
  ''' <summary>
  ''' Deletes the row matching the key in Col. Col is left unchanged, so the caller still holds the
  ''' removed values.
  ''' </summary>
  Public Overrides Function Remove() As Boolean
    Try
      _Bitacora.Concepto = Me.GetType().Name
      Dim Ocmd As New TDelete(_Transaccion.Conexion)
      Ocmd.Table = "Exp_Ubicacion"

      Ocmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
      Ocmd.Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Id))
      If Ocmd.Execute Then
        Return True
      End If
      Call Save_Msg(Me, Ocmd.MSG_Error, NameOf(Remove))
      _MsgError = Ocmd.MSG_Error
    Catch ex As Exception
      Call Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Loads one location by its key. The selected columns must cover every column that Record_Load
  ''' reads, or the copy into Col throws and the catch returns False.
  ''' </summary>
  Public Overrides Function ListKey() As Boolean
    Try
      Dim Ocmd As New TQuery(_Transaccion.Conexion)

      Ocmd.Selected(New TField("A", "Emp_Id"))
      Ocmd.Selected(New TField("A", "Ubicacion_Nombre"))
      Ocmd.Selected(New TField("A", "Ubicacion_Id"))
      Ocmd.Selected(New TField("A", "Ubicacion_Localidad"))
      Ocmd.Selected(New TField("A", "Ubicacion_Num_Localidad"))
      Ocmd.Selected(New TField("A", "Nivel1_Id"))
      Ocmd.Selected(New TField("A", "Nivel2_Id"))
      Ocmd.Selected(New TField("A", "Nivel3_Id"))
      Ocmd.Selected(New TField("A", "Nivel4_Id"))
      Ocmd.Selected(New TField("A", "Ubicacion_Barrio"))
      Ocmd.Selected(New TField("A", "Ubicacion_Nombre"))
      Ocmd.Selected(New TField("A", "Color_Id"))
      Ocmd.Selected(New TField("A", "Ubicacion_Lado"))
      Ocmd.Selected(New TField("A", "Ubicacion_Senas"))
      Ocmd.Selected(New TField("A", "CC_Id"))
      Ocmd.Selected(New TField("A", "Zona_Id"))
      Ocmd.Selected(New TField("A", "Ubicacion_Observaciones"))
      Ocmd.Selected(New TField("A", "Ubicacion_Ultima_Orden"))
      Ocmd.Selected(New TField("A", "Ubicacion_Ultimo_CI"))
      Ocmd.Selected(New TField("A", "Ubicacion_Ultimo_RFC"))
      Ocmd.Selected(New TField("A", "Latitud"))
      Ocmd.Selected(New TField("A", "Longitud"))
      Ocmd.Selected(New TField("A", "Ubicacion_Telefono"))

      Ocmd.From(New TFrom("Exp_Ubicacion", "A", True))

      Ocmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
      Ocmd.Where(New TField("A", "Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ubicacion_Id))
      ' There are three outcomes. A hit replaces _Data and loads Col and returns True. No rows
      ' sets _Eof and "No hay datos", resets Col and returns False without logging. A failed Open
      ' is logged. So a False result does not always mean a database error.
      If Ocmd.Open Then
        If Ocmd.RowCount > 0 Then
          _Eof = False
          Clear()
          _Data.Tables.Add(Ocmd.Data)
          Me.Record_Load()
          Return True
        Else
          _Eof = True
          _MsgError = "No hay datos"
          _Cols.Initialize()
        End If
        Return False
      Else

        Call Save_Msg(Me, Ocmd.MSG_Error, NameOf(ListKey))
        _MsgError = Ocmd.MSG_Error
      End If

    Catch ex As Exception
      Call Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
    End Try
    Return False
  End Function
  ''' <summary>
  ''' Returns a lookup table with the columns Id and Nombre for one company, ordered by name.
  ''' TipoFiltro adds an exact id match, a Parecido match on the name, or no extra filter for any
  ''' other value, which returns all of the company's locations.
  ''' </summary>
  Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
    Try
      Dim Ocmd As New TQuery(_Transaccion.Conexion)
      Ocmd.Selected(New TField("A", "Ubicacion_Id", "Id"))
      Ocmd.Selected(New TField("A", "Ubicacion_Nombre", "Nombre"))
      Ocmd.From(New TFrom("Exp_Ubicacion", "A", True))

      Ocmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
      If Param.TipoFiltro = TParam.Id Then
        Ocmd.Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      ElseIf Param.TipoFiltro = TParam.Nombre Then
        Ocmd.Where(New TField("Ubicacion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
      End If
      Ocmd.OrdenBy(New TField("A", "Ubicacion_Nombre"), TipoOrden.Ascendente)
      If Ocmd.Open Then
        ' Unlike ListKey, an empty result still returns True, so callers must check _Eof to tell
        ' that nothing matched.
        _Eof = If(Ocmd.RowCount > 0, False, True)
        Clear()
        _Data.Tables.Add(Ocmd.Data)
        _MsgError = ""
        ' The Id and Nombre result cannot feed Record_Load, so Col is reset and no longer
        ' describes any row.
        _Cols.Initialize()
        Return True
      End If

      Call Save_Msg(Me, Ocmd.MSG_Error, NameOf(List))
      _MsgError = Ocmd.MSG_Error
    Catch ex As Exception
      Call Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Copies row 0 of table 0 into Col and expects the ListKey column set. Nullable columns default
  ''' to "" for text, 0 for numbers and 1900-01-01 for Ubicacion_Ultima_Orden. The other columns are
  ''' converted directly, so a DBNull in any of them throws. ListKey then catches it and returns
  ''' False, with _Data already replaced.
  ''' </summary>
  Protected Overrides Sub Record_Load()
    _Cols.Initialize()
    With _Data.Tables(0).Rows(0)
      _Cols.Emp_id = CInt(.Item("Emp_Id"))
      _Cols.Ubicacion_Id = CStr(.Item("Ubicacion_Id"))
      _Cols.Ubicacion_Nombre = CStr(.Item("Ubicacion_Nombre"))
      ' IIf evaluates both branches before it chooses one, and reading Item twice is harmless
      ' here.
      _Cols.Ubicacion_Localidad = CStr(IIf(Not IsDBNull(.Item("Ubicacion_Localidad")), .Item("Ubicacion_Localidad"), ""))
      _Cols.Ubicacion_Num_Localidad = CStr(IIf(Not IsDBNull(.Item("Ubicacion_Num_Localidad")), .Item("Ubicacion_Num_Localidad"), ""))
      _Cols.Nivel1_Id = CInt(.Item("Nivel1_Id"))
      _Cols.Nivel2_Id = CInt(.Item("Nivel2_Id"))
      _Cols.Nivel3_Id = CInt(.Item("Nivel3_Id"))
      _Cols.Nivel4_Id = CInt(.Item("Nivel4_Id"))
      _Cols.Ubicacion_Barrio = CStr(.Item("Ubicacion_Barrio"))
      _Cols.Color_Id = CInt(IIf(Not IsDBNull(.Item("Color_Id")), .Item("Color_Id"), 0))
      _Cols.Ubicacion_Lado = CStr(IIf(Not IsDBNull(.Item("Ubicacion_Lado")), .Item("Ubicacion_Lado"), ""))
      _Cols.Ubicacion_Senas = CStr(IIf(Not IsDBNull(.Item("Ubicacion_Senas")), .Item("Ubicacion_Senas"), ""))
      _Cols.CC_Id = CInt(IIf(Not IsDBNull(.Item("CC_Id")), .Item("CC_Id"), 0))
      _Cols.Zona_Id = CInt(IIf(Not IsDBNull(.Item("Zona_Id")), .Item("Zona_Id"), 0))
      _Cols.Ubicacion_Observaciones = CStr(IIf(Not IsDBNull(.Item("Ubicacion_Observaciones")), .Item("Ubicacion_Observaciones"), ""))
      _Cols.Ubicacion_Ultima_Orden = CDate(IIf(Not IsDBNull(.Item("Ubicacion_Ultima_Orden")), .Item("Ubicacion_Ultima_Orden"), "1900-01-01"))
      _Cols.Ubicacion_Ultimo_CI = CStr(IIf(Not IsDBNull(.Item("Ubicacion_Ultimo_CI")), .Item("Ubicacion_Ultimo_CI"), ""))
      _Cols.Ubicacion_Ultimo_RFC = CStr(IIf(Not IsDBNull(.Item("Ubicacion_Ultimo_RFC")), .Item("Ubicacion_Ultimo_RFC"), ""))
      _Cols.Longitud = CDbl(.Item("Longitud"))
      _Cols.Latitud = CDbl(.Item("Latitud"))
      _Cols.Ubicacion_Telefono = CInt(.Item("Ubicacion_Telefono"))
    End With
  End Sub
  ''' <summary>
  ''' Returns the highest numeric Ubicacion_Id of the company plus one. For example, with ids "7",
  ''' "12" and one non-numeric id, the result is 13. It throws instead of returning when the query
  ''' cannot open, so every caller must catch, as Insert does.
  ''' </summary>
  Protected Overrides Function GetNext_Identity() As Long
    Dim Ocmd As New TQuery(_Transaccion.Conexion)
    ' Orders also store non-numeric ids (e.g. "EC0000000000733"), so only numeric ids count.
    Ocmd.Selected(New TField("", "max(CAST(A.Ubicacion_Id AS BIGINT))", "Maximo"))
    Ocmd.From(New TFrom("Exp_Ubicacion", "A", True))
    Ocmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
    ' The ISNUMERIC condition is combined with the Emp_Id filter, so the CAST in the select runs
    ' only on ids that SQL Server accepts as numeric.
    Ocmd.Where(New TField("", "isnumeric(A.Ubicacion_Id)"), OperadoresFiltros.Igual, New TValue(1))
    If Ocmd.Open Then
      ' MAX over zero matching rows yields a single row with DBNull. That case starts numbering
      ' at 1.
      If (IsDBNull(Ocmd.Data.Rows(0).Item("Maximo"))) Then
        Return 1
      Else
        ' Item returns Object, so the addition is late-bound before CLng. A Maximo of 12 gives 13.
        Return CLng(Ocmd.Data.Rows(0).Item("Maximo") + 1)
      End If
    Else
      Throw New Exception(Ocmd.MSG_Error)
    End If
  End Function
End Class
