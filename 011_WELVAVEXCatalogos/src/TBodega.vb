' Manages warehouse (Bodega) records of a company and branch on top of TManagerTable, building
' every statement with TQuery, TInsert, TUpdate and TDelete on _Transaccion.Conexion. Results land
' in one of three places: the inherited _Data with _Eof and _MsgError for list queries, _Cols for
' a single record, or a returned list of TRegBodega. Writes read their key and values from _Cols,
' so callers set Col before Insert, Modify, Remove or Eliminar, and ListKey fills it back through
' Record_Load. Insert creates the warehouse row and then placeholder X, Y and Z position rows;
' Eliminar deletes the warehouse row and then its positions. Each public query and write method
' catches its own errors, logs them with Save_Msg, stores the message in _MsgError and reports
' failure as False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

''' <summary>
''' Each instance works on one warehouse at a time, identified by Emp_Id, Suc_Id and Bodega_Id
''' together. Every update, delete and ListKey filters on all three of these parts.
''' </summary>
Public Class TBodega
  Inherits AccesoTablas.TManagerTable
  ''' <summary>
  ''' Current record. It is the input for every write and the key for ListKey. List queries reset it
  ''' with Initialize, so after List or either ObtenerBodegasXNiveles method it no longer holds the
  ''' last key.
  ''' </summary>
  Private _Cols As New TRegBodega
  ''' <summary>
  ''' Log writer. Remove and Eliminar_Bodega add one entry per deleted warehouse and save it in a
  ''' transaction of its own.
  ''' </summary>
  Private _Bitacora As New BITACORASQL.TBitacoraSQL
  Public Sub New(ByVal pConexion As Acceso_Generico)
    MyBase.New(pConexion)
  End Sub
  ''' <summary>
  ''' Replacing this object changes what every later write and ListKey uses. Insert writes the new
  ''' Bodega_Id back into whichever object is set here.
  ''' </summary>
  Public Property Col() As AccesoTablas.TRegBodega
    Get
      Col = _Cols
    End Get
    Set(ByVal value As AccesoTablas.TRegBodega)
      _Cols = value
    End Set
  End Property
  ''' <summary>
  ''' Builds a report list of warehouses with their levels, branch, zone, branch type and chain,
  ''' limited to what the user in Param.Id may see. A first query reads that user's role and its
  ''' Rol_Ver_Todas_Sucursal_Rep flag. When the flag is set, branches are admitted through the
  ''' role's chain table; otherwise they are admitted through the user's own company and branch
  ''' assignments. Rows go into _Data, and _Eof is set when the result is empty.
  ''' </summary>
  Public Function ObtenerBodegasXNivelesReporte(ByVal Param As ParamFilter) As Boolean
    Try
      ' If the user is not found, both variables keep these defaults. The user-based filter below
      ' is then used, and role 0 is never queried.
      Dim vRolUsuarioLogeado As Integer = 0
      Dim vVerTodasReportes As Boolean = False

      Dim InnerJoinRL As New TJoin(TTipoJoin.Inner, "Seg_Rol", "B", True)
      InnerJoinRL.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TField("B", "Rol_Id"))

      Dim vObjData As New TQuery(_Transaccion.Conexion)
      vObjData.Selected(New TField("A", "Rol_Id"))
      vObjData.Selected(New TField("B", "Rol_Ver_Todas_Sucursal_Rep"))
      vObjData.From(New TFrom("Seg_Usuario", "A", True))
      vObjData.From(InnerJoinRL)
      ' Here Param.Id is the user id, not a warehouse id. The second query uses it the same way
      ' when the flag is off.
      vObjData.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      If vObjData.Open Then
        If vObjData.RowCount > 0 Then
          vRolUsuarioLogeado = vObjData.Data.Rows(0).Item("Rol_Id")
          vVerTodasReportes = vObjData.Data.Rows(0).Item("Rol_Ver_Todas_Sucursal_Rep")
        End If
      Else
        ' Thrown so that the outer Catch logs the message under this method's name and returns
        ' False.
        Throw New Exception(vObjData.MSG_Error)
      End If

      ' The joins are only built here and are attached further down. Each level repeats the keys
      ' of the level above, so Nivel3 matches on company, Nivel1 and Nivel2 together.
      Dim InnerJoinN1 As New TJoin(TTipoJoin.Inner, "Nivel1", "B", True)
      InnerJoinN1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))

      Dim InnerJoinN2 As New TJoin(TTipoJoin.Inner, "Nivel2", "C", True)
      InnerJoinN2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
      InnerJoinN2.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))

      Dim InnerJoinN3 As New TJoin(TTipoJoin.Inner, "Nivel3", "D", True)
      InnerJoinN3.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
      InnerJoinN3.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
      InnerJoinN3.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))

      Dim InnerJoinS As New TJoin(TTipoJoin.Inner, "Sucursal", "E", True)
      InnerJoinS.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
      InnerJoinS.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))
      InnerJoinS.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel2_Id"))
      InnerJoinS.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel3_Id"))

      Dim InnerJoinB As New TJoin(TTipoJoin.Inner, "Bodega", "F", True)
      InnerJoinB.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
      InnerJoinB.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))

      ' G and H together restrict branches to those assigned to one user. H joins to G by
      ' Usuario_Id, so G must be attached before H.
      Dim InnerJoinESU As New TJoin(TTipoJoin.Inner, "Seg_Empresa_x_Usuario", "G", True)
      InnerJoinESU.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))

      Dim InnerJoinSUU As New TJoin(TTipoJoin.Inner, "Seg_Sucursal_x_Usuario", "H", True)
      InnerJoinSUU.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
      InnerJoinSUU.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("H", "Suc_Id"))
      InnerJoinSUU.Where(New TField("G", "Usuario_Id"), OperadoresFiltros.Igual, New TField("H", "Usuario_Id"))

      Dim InnerJoinZ As New TJoin(TTipoJoin.Inner, "Zona", "I", True)
      InnerJoinZ.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
      InnerJoinZ.Where(New TField("E", "Zona_Id"), OperadoresFiltros.Igual, New TField("I", "Zona_Id"))

      Dim InnerJoinTS As New TJoin(TTipoJoin.Inner, "Tipo_Sucursal", "J", True)
      InnerJoinTS.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
      InnerJoinTS.Where(New TField("E", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("J", "TipoSucursal_Id"))

      Dim InnerJoinCA As New TJoin(TTipoJoin.Inner, "Cadena", "K", True)
      InnerJoinCA.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("K", "Emp_Id"))
      InnerJoinCA.Where(New TField("E", "Cadena_Id"), OperadoresFiltros.Igual, New TField("K", "Cadena_Id"))

      ' L lists chains per role. It is attached only for roles that see all branches, and the
      ' Rol_Id filter below completes it.
      Dim InnerJoinCXU As New TJoin(TTipoJoin.Inner, "Seg_Cadena_x_Rol", "L", True)
      InnerJoinCXU.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id"))
      InnerJoinCXU.Where(New TField("E", "Cadena_Id"), OperadoresFiltros.Igual, New TField("L", "Cadena_Id"))

      ' Clears the role query so the same TQuery object can be reused for the main query.
      vObjData.Clear()
      vObjData.Selected(New TField("A", "Emp_Id"))
      vObjData.Selected(New TField("A", "Emp_Nombre"))
      vObjData.Selected(New TField("B", "Nivel1_Id"))
      vObjData.Selected(New TField("B", "Nivel1_Nombre"))
      vObjData.Selected(New TField("C", "Nivel2_Id"))
      vObjData.Selected(New TField("C", "Nivel2_Nombre"))
      vObjData.Selected(New TField("D", "Nivel3_Id"))
      vObjData.Selected(New TField("D", "Nivel3_Nombre"))
      vObjData.Selected(New TField("E", "Suc_Id"))
      vObjData.Selected(New TField("E", "Suc_Nombre"))
      vObjData.Selected(New TField("E", "Suc_CEDI"))
      vObjData.Selected(New TField("F", "Bodega_Id"))
      vObjData.Selected(New TField("F", "Bodega_Nombre"))
      vObjData.Selected(New TField("I", "Zona_Id"))
      vObjData.Selected(New TField("I", "Zona_Nombre"))
      vObjData.Selected(New TField("J", "TipoSucursal_Id"))
      vObjData.Selected(New TField("J", "TipoSucursal_Nombre"))
      vObjData.Selected(New TField("K", "Cadena_Id"))
      vObjData.Selected(New TField("K", "Cadena_Nombre"))
      vObjData.Selected(New TField("E", "Suc_Activo"))
      vObjData.From(New TFrom("Empresa", "A", True))
      vObjData.From(InnerJoinN1)
      vObjData.From(InnerJoinN2)
      vObjData.From(InnerJoinN3)
      vObjData.From(InnerJoinS)
      vObjData.From(InnerJoinB)
      ' Only one access path is attached. Example: for a flagged role 5, a branch appears when its
      ' chain has a Seg_Cadena_x_Rol row for role 5. Otherwise a branch appears only when the user
      ' has rows for it in both Seg_Empresa_x_Usuario and Seg_Sucursal_x_Usuario.
      If vVerTodasReportes Then
        vObjData.From(InnerJoinCXU)
      Else
        vObjData.From(InnerJoinESU)
        vObjData.From(InnerJoinSUU)
      End If
      vObjData.From(InnerJoinZ)
      vObjData.From(InnerJoinTS)
      vObjData.From(InnerJoinCA)
      vObjData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

      ' This choice must match the join choice above, because alias L exists in the query only on
      ' the flagged path and G only on the other.
      If vVerTodasReportes = True Then
        vObjData.Where(New TField("L", "Rol_Id"), OperadoresFiltros.Igual, New TValue(vRolUsuarioLogeado))
      Else
        vObjData.Where(New TField("G", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      End If

      ' Rows whose id is 0 at any level, from Nivel1 down to warehouse, are left out of the
      ' report.
      vObjData.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.Where(New TField("F", "Bodega_Id"), OperadoresFiltros.Diferente, New TValue(0))

      ' Rows are ordered by name from company down to warehouse, so the warehouses of one branch
      ' stay together under their hierarchy.
      vObjData.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("F", "Bodega_Nombre"), TipoOrden.Ascendente)

      If vObjData.Open Then
        ' An empty result still returns True. Callers tell it apart by _Eof.
        _Eof = (vObjData.RowCount <= 0)
        Clear()
        _Data.Tables.Add(vObjData.Data())
        _MsgError = ""
        ' _Cols is reset because the loaded table is a list of many rows, not a single record.
        _Cols.Initialize()
        Return True
      Else
        Throw New Exception(vObjData.MSG_Error)
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, "ObtenerBodegasXNivelesReporte")
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Creates a warehouse with the next free Bodega_Id plus one placeholder position at each level.
  ''' Insertar_Bodega must run first, because it stores the new id in _Cols and every later step
  ''' uses it. Position rows left under that key are deleted Z, Y, X, then the placeholders are
  ''' inserted X, Y, Z, since Y rows carry an X id and Z rows carry both. A failing step's message
  ''' is rethrown, logged again here and returned as False. Steps already run are not undone by this
  ''' method.
  ''' </summary>
  Public Overrides Function Insert() As Boolean
    Try

      If Not Insertar_Bodega() Then
        Throw New Exception(_MsgError)
      End If

      If Not Eliminar_Pocision_Z() Then
        Throw New Exception(_MsgError)
      End If

      If Not Eliminar_Pocision_Y() Then
        Throw New Exception(_MsgError)
      End If

      If Not Eliminar_Pocision_X() Then
        Throw New Exception(_MsgError)
      End If

      If Not Insertar_Pocision_X() Then
        Throw New Exception(_MsgError)
      End If

      If Not Insertar_Pocision_Y() Then
        Throw New Exception(_MsgError)
      End If

      If Not Insertar_Pocision_Z() Then
        Throw New Exception(_MsgError)
      End If

      Return True

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Overwrites the editable fields of the warehouse whose full key is in _Cols. The key columns
  ''' never change, and Bodega_Fec_Actualizacion is stamped with the local clock. A failed Execute
  ''' is logged and returned as False with its message.
  ''' </summary>
  Public Overrides Function Modify() As Boolean
    Try
      Dim Upd As New TUpdate(_Transaccion.Conexion()) With {.Table = "Bodega"}
      Upd.SetValue("Bodega_Nombre", New TValue(_Cols.Nombre))
      Upd.SetValue("Bodega_Email", New TValue(_Cols.Email))
      Upd.SetValue("Bodega_Responsable", New TValue(_Cols.Responsable))
      Upd.SetValue("Bodega_Default_Apartado", New TValue(_Cols.Default_Apartado))
      Upd.SetValue("Bodega_Default_Facturacion", New TValue(_Cols.Default_Facturacion))
      Upd.SetValue("Bodega_Existencia_Disponible", New TValue(_Cols.Existencia_Disponible))
      Upd.SetValue("Bodega_Conversion_Automatica_Hijos_Padres", New TValue(_Cols.Conversion_Automatica_Hijos_Padres))
      Upd.SetValue("Bodega_Fec_Actualizacion", New TValue(Now()))
      Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Upd.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
      If Upd.Execute Then
        Return True
      Else
        Save_Msg(Me, Upd.MSG_Error, "Modify")
        _MsgError = Upd.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Deletes the warehouse row only and leaves its position rows in place. It then logs the SQL
  ''' text of the delete.
  ''' </summary>
  Public Overrides Function Remove() As Boolean
    Try
      _Bitacora.Concepto = Me.GetType.Name
      Dim Del As New TDelete(_Transaccion.Conexion) With {.Table = "Bodega"}
      Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
      If Del.Execute Then
        ' The entry carries the table name, the SQL text and the key parts. The remaining
        ' arguments are passed as 0 and an empty string.
        _Bitacora.Add("Bodega", Del.SQL, _Cols.Emp_Id, _Cols.Suc_Id, 0, _Cols.Bodega_Id, "")
        ' The transaction begins after the delete has run, so it covers only the log save. If the
        ' save fails, it is rolled back and the message is kept in _MsgError, but the method still
        ' returns True because the row is already deleted.
        Try
          _Transaccion.BeginTransaction()
          If Not _Bitacora.Guardar() Then Throw New Exception(_Bitacora.MSG_Error)
          _Transaccion.Commit()
        Catch ex As Exception
          _Transaccion.Rollback()
          Save_Msg(Me, ex.Message, "Remove")
          _MsgError = ex.Message
        End Try
        Return True
      Else
        Save_Msg(Me, Del.MSG_Error, "Remove")
        _MsgError = Del.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Full delete. Eliminar_Bodega removes and logs the warehouse row first, then the Z, Y and X
  ''' position rows are removed by the same key. Unlike Remove, a failed log save stops the sequence
  ''' here and returns False, and by then the warehouse row is already deleted.
  ''' </summary>
  Public Function Eliminar() As Boolean
    Try

      If Not Eliminar_Bodega() Then
        Throw New Exception(_MsgError)
      End If

      If Not Eliminar_Pocision_Z() Then
        Throw New Exception(_MsgError)
      End If

      If Not Eliminar_Pocision_Y() Then
        Throw New Exception(_MsgError)
      End If

      If Not Eliminar_Pocision_X() Then
        Throw New Exception(_MsgError)
      End If

      Return True

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Loads one warehouse by the full key in _Cols into _Data, then into _Cols through Record_Load.
  ''' Zero rows returns False with _Eof True, the message "No hay datos" and a reset _Cols. A failed
  ''' query also returns False but leaves _Eof untouched, so _Eof, not the return value, separates
  ''' the two cases.
  ''' </summary>
  Public Overrides Function ListKey() As Boolean
    Try
      Dim vObjData As New TQuery(_Transaccion.Conexion)
      vObjData.Selected(New TField("A", "Emp_Id"))
      vObjData.Selected(New TField("A", "Suc_Id"))
      vObjData.Selected(New TField("A", "Bodega_Id"))
      vObjData.Selected(New TField("A", "Bodega_Nombre"))
      vObjData.Selected(New TField("A", "Bodega_Email"))
      vObjData.Selected(New TField("A", "Bodega_Responsable"))
      vObjData.Selected(New TField("A", "Bodega_Default_Apartado"))
      vObjData.Selected(New TField("A", "Bodega_Default_Facturacion"))
      vObjData.Selected(New TField("A", "Bodega_Existencia_Disponible"))
      vObjData.Selected(New TField("A", "Bodega_Conversion_Automatica_Hijos_Padres"))
      vObjData.From(New TFrom("Bodega", "A", True))
      vObjData.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      vObjData.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      vObjData.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
      If vObjData.Open Then
        If vObjData.RowCount > 0 Then
          _Eof = False
          ' Clear is called before the table is added. Record_Load reads Tables(0), so the new
          ' result must be the first table.
          Me.Clear()
          _Data.Tables.Add(vObjData.Data())
          Me.Record_Load()
          Return True
        Else
          _Eof = True
          _MsgError = "No hay datos"
          _Cols.Initialize()
          Return False
        End If
      Else
        Save_Msg(Me, vObjData.MSG_Error, "ListKey")
        _MsgError = vObjData.MSG_Error
        Return False
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Fills _Data with Id, Nombre and Responsable for one company and branch, ordered by name.
  ''' Param.TipoFiltro picks an extra filter: ID matches Param.Id exactly, Nombre applies the
  ''' Parecido operator to Param.Nombre, and any other value lists the whole branch. The columns are
  ''' aliased, so readers of _Data must use Id, Nombre and Responsable.
  ''' </summary>
  Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
    Try

      Dim MiObjData As New TQuery(_Transaccion.Conexion)
      MiObjData.Selected(New TField("A", "Bodega_Id", "Id"))
      MiObjData.Selected(New TField("A", "Bodega_Nombre", "Nombre"))
      MiObjData.Selected(New TField("A", "Bodega_Responsable", "Responsable"))

      MiObjData.From(New TFrom("Bodega", "A", True))
      MiObjData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
      MiObjData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
      If Param.TipoFiltro = TParam.ID Then
        MiObjData.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      ElseIf Param.TipoFiltro = TParam.Nombre Then
        MiObjData.Where(New TField("A", "Bodega_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
      End If
      MiObjData.OrdenBy(New TField("A", "Bodega_Nombre"), TipoOrden.Ascendente)
      If MiObjData.Open Then
        ' True is returned for an empty result too. _Eof tells callers there is nothing to read.
        _Eof = (MiObjData.RowCount <= 0)
        Clear()
        _Data.Tables.Add(MiObjData.Data())
        _MsgError = ""
        _Cols.Initialize()
        Return True
      Else
        Save_Msg(Me, MiObjData.MSG_Error, "List")
        _MsgError = MiObjData.MSG_Error
        Return False
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Uses the same filters as List, but returns TRegBodega objects instead of filling _Data, and
  ''' has no ORDER BY, so the row order is whatever the database returns. Only Bodega_Id, Nombre and
  ''' Responsable are set on each object. It returns an empty list when nothing matches and Nothing
  ''' on failure, so callers must check for Nothing before iterating.
  ''' </summary>
  Public Function ListSucursal_Admin(ByVal Param As ParamFilter) As List(Of TRegBodega)
    Try
      Dim vObjData As New TQuery(_Transaccion.Conexion)
      Dim vDatos As New List(Of TRegBodega)

      vObjData.Selected(New TField("A", "Bodega_Id", "Id"))
      vObjData.Selected(New TField("A", "Bodega_Nombre", "Nombre"))
      vObjData.Selected(New TField("A", "Bodega_Responsable", "Responsable"))

      vObjData.From(New TFrom("Bodega", "A", True))
      vObjData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
      vObjData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
      If Param.TipoFiltro = TParam.ID Then
        vObjData.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      ElseIf Param.TipoFiltro = TParam.Nombre Then
        vObjData.Where(New TField("A", "Bodega_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
      End If
      If vObjData.Open Then
        ' Each row is read by the aliases set in the select. An alias renamed there must be
        ' renamed here as well.
        vDatos = (From A As Object In vObjData.Data.Rows
                     Let vBodega = New TRegBodega With {
                         .Bodega_Id = A("Id"),
                         .Nombre = A("Nombre"),
                         .Responsable = A("Responsable")}
                     Select vBodega).ToList
      Else
        Throw New Exception(vObjData.MSG_Error)
      End If

      Return vDatos
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Works like ListSucursal_Admin. Unless Param.Todas is True, it keeps only warehouses with rows
  ''' in Tipo_Mov_Sucursal_Bodega, and only rows of Param.TipoMovId when that value is not 0.
  ''' </summary>
  Public Function ListSucursal(ByVal Param As ParamFilter) As List(Of TRegBodega)
    Try
      Dim vObjData As New TQuery(_Transaccion.Conexion)
      Dim vDatos As New List(Of TRegBodega)

      vObjData.Selected(New TField("A", "Bodega_Id", "Id"))
      vObjData.Selected(New TField("A", "Bodega_Nombre", "Nombre"))
      vObjData.Selected(New TField("A", "Bodega_Responsable", "Responsable"))

      vObjData.From(New TFrom("Bodega", "A", True))
      ' Table B is joined through WHERE conditions added below. The FROM entry and those
      ' conditions sit under the same Todas check and must stay together.
      If Param.Todas = False Then vObjData.From(New TFrom("Tipo_Mov_Sucursal_Bodega", "B", True))
      vObjData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
      vObjData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
      If Param.TipoFiltro = TParam.ID Then
        vObjData.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      ElseIf Param.TipoFiltro = TParam.Nombre Then
        vObjData.Where(New TField("A", "Bodega_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
      End If
      If Param.Todas = False Then
        vObjData.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        vObjData.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        vObjData.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
        ' A TipoMovId of 0 leaves the movement type open, so any type qualifies.
        If Param.TipoMovId <> 0 Then
          vObjData.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoMovId))
        End If
      End If

      ' The join yields one row per matching movement row, and grouping collapses them. Example: a
      ' warehouse with rows for types 1 and 2, with TipoMovId 0, comes back twice from the join
      ' and once after GROUP BY. Every selected column must be listed in the grouping.
      vObjData.GroupBy("A", "Bodega_Id")
      vObjData.GroupBy("A", "Bodega_Nombre")
      vObjData.GroupBy("A", "Bodega_Responsable")


      If vObjData.Open Then
        vDatos = (From A As Object In vObjData.Data.Rows
                     Let vBodega = New TRegBodega With {
                         .Bodega_Id = A("Id"),
                         .Nombre = A("Nombre"),
                         .Responsable = A("Responsable")}
                     Select vBodega).ToList
      Else
        Throw New Exception(vObjData.MSG_Error)
      End If

      Return vDatos
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Same as ListSucursal, except that when Param.Todas is False, Tipo_Id is always compared with
  ''' Param.TipoMovId. A TipoMovId of 0 therefore matches only movement rows whose Tipo_Id is 0, not
  ''' any type.
  ''' </summary>
  Public Function ListBodegasActivas(ByVal Param As ParamFilter) As List(Of TRegBodega)
    Try
      Dim vObjData As New TQuery(_Transaccion.Conexion)
      Dim vDatos As New List(Of TRegBodega)

      vObjData.Selected(New TField("A", "Bodega_Id", "Id"))
      vObjData.Selected(New TField("A", "Bodega_Nombre", "Nombre"))
      vObjData.Selected(New TField("A", "Bodega_Responsable", "Responsable"))

      vObjData.From(New TFrom("Bodega", "A", True))
      If Param.Todas = False Then vObjData.From(New TFrom("Tipo_Mov_Sucursal_Bodega", "B", True))
      vObjData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
      vObjData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
      If Param.TipoFiltro = TParam.ID Then
        vObjData.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      ElseIf Param.TipoFiltro = TParam.Nombre Then
        vObjData.Where(New TField("A", "Bodega_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
      End If
      If Param.Todas = False Then
        vObjData.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        vObjData.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        vObjData.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
        vObjData.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoMovId))
      End If

      ' Grouping removes the duplicate warehouse rows that the join can produce when several
      ' movement rows match.
      vObjData.GroupBy("A", "Bodega_Id")
      vObjData.GroupBy("A", "Bodega_Nombre")
      vObjData.GroupBy("A", "Bodega_Responsable")

      If vObjData.Open Then
        vDatos = (From A As Object In vObjData.Data.Rows
                     Let vBodega = New TRegBodega With {
                         .Bodega_Id = A("Id"),
                         .Nombre = A("Nombre"),
                         .Responsable = A("Responsable")}
                     Select vBodega).ToList
      Else
        Throw New Exception(vObjData.MSG_Error)
      End If

      Return vDatos
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Lists every warehouse of Param.Empresa with its company, level and branch names, without the
  ''' user access filter of the report version. The tables are listed in FROM and joined through
  ''' WHERE equalities, each level matching the keys of the level above. Ids of 0 are excluded at
  ''' every level, and rows go to _Data ordered from company name down to warehouse name.
  ''' </summary>
  Public Function ObtenerBodegasXNiveles(ByVal Param As ParamFilter) As Boolean
    Try
      Dim vObjData As New TQuery(_Transaccion.Conexion)
      vObjData.Selected(New TField("A", "Emp_Id"))
      vObjData.Selected(New TField("A", "Emp_Nombre"))
      vObjData.Selected(New TField("B", "Nivel1_Id"))
      vObjData.Selected(New TField("B", "Nivel1_Nombre"))
      vObjData.Selected(New TField("C", "Nivel2_Id"))
      vObjData.Selected(New TField("C", "Nivel2_Nombre"))
      vObjData.Selected(New TField("D", "Nivel3_Id"))
      vObjData.Selected(New TField("D", "Nivel3_Nombre"))
      vObjData.Selected(New TField("E", "Suc_Id"))
      vObjData.Selected(New TField("E", "Suc_Nombre"))
      vObjData.Selected(New TField("E", "Suc_CEDI"))
      vObjData.Selected(New TField("F", "Bodega_Id"))
      vObjData.Selected(New TField("F", "Bodega_Nombre"))
      vObjData.From(New TFrom("Empresa", "A", True))
      vObjData.From(New TFrom("Nivel1", "B", True))
      vObjData.From(New TFrom("Nivel2", "C", True))
      vObjData.From(New TFrom("Nivel3", "D", True))
      vObjData.From(New TFrom("Sucursal", "E", True))
      vObjData.From(New TFrom("Bodega", "F", True))
      vObjData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
      vObjData.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
      vObjData.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
      vObjData.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
      vObjData.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
      vObjData.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
      vObjData.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
      vObjData.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
      ' Branches match Nivel3 on company and all three level ids, the same keys the report version
      ' joins on.
      vObjData.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
      vObjData.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
      vObjData.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))
      vObjData.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
      vObjData.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
      vObjData.Where(New TField("F", "Bodega_Id"), OperadoresFiltros.Diferente, New TValue(0))
      vObjData.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)
      vObjData.OrdenBy(New TField("F", "Bodega_Nombre"), TipoOrden.Ascendente)
      If vObjData.Open Then
        ' _Eof is True when the company has no matching warehouses, and the method still returns
        ' True.
        _Eof = (vObjData.RowCount <= 0)
        Clear()
        _Data.Tables.Add(vObjData.Data())
        _MsgError = ""
        _Cols.Initialize()
        Return True
      Else
        Save_Msg(Me, vObjData.MSG_Error, "ObtenerBodegasXNiveles")
        _MsgError = vObjData.MSG_Error
        Return False
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

#Region "Metodos de Insercion"

  ''' <summary>
  ''' Takes the next id for the company and branch in _Cols and stores it there before inserting.
  ''' This way the position inserts that follow in Insert use the same Bodega_Id. A GetNext_Identity
  ''' failure throws and is caught below.
  ''' </summary>
  Private Function Insertar_Bodega() As Boolean
    Try
      Dim Ins As New TInsert(_Transaccion.Conexion())
      _Cols.Bodega_Id = GetNext_Identity()
      Ins.Table = "Bodega"
      Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
      Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
      Ins.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
      Ins.Into("Bodega_Nombre", New TValue(_Cols.Nombre))
      Ins.Into("Bodega_Email", New TValue(_Cols.Email))
      Ins.Into("Bodega_Responsable", New TValue(_Cols.Responsable))
      Ins.Into("Bodega_Default_Apartado", New TValue(_Cols.Default_Apartado))
      Ins.Into("Bodega_Default_Facturacion", New TValue(_Cols.Default_Facturacion))
      Ins.Into("Bodega_Existencia_Disponible", New TValue(_Cols.Existencia_Disponible))
      Ins.Into("Bodega_Conversion_Automatica_Hijos_Padres", New TValue(_Cols.Conversion_Automatica_Hijos_Padres))
      Ins.Into("Bodega_Fec_Actualizacion", New TValue(Now()))
      If Ins.Execute Then
        Return True
      Else
        Save_Msg(Me, Ins.MSG_Error, "Insert")
        _MsgError = Ins.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes the warehouse row by its full key and logs the SQL text, like Remove. Unlike Remove,
  ''' it returns False when the log save fails, so Eliminar stops before deleting the positions.
  ''' </summary>
  Private Function Eliminar_Bodega() As Boolean
    Try
      _Bitacora.Concepto = Me.GetType.Name
      Dim Del As New TDelete(_Transaccion.Conexion) With {.Table = "Bodega"}
      Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
      If Del.Execute Then
        _Bitacora.Add("Bodega", Del.SQL, _Cols.Emp_Id, _Cols.Suc_Id, 0, _Cols.Bodega_Id, "")
        Try
          ' The transaction covers only the log save, because the delete has already executed.
          _Transaccion.BeginTransaction()
          If Not _Bitacora.Guardar() Then Throw New Exception(_Bitacora.MSG_Error)
          _Transaccion.Commit()
        Catch ex As Exception
          _Transaccion.Rollback()
          Save_Msg(Me, ex.Message, "Eliminar_Bodega")
          _MsgError = ex.Message
          Return False
        End Try
        Return True
      Else
        Save_Msg(Me, Del.MSG_Error, "Remove")
        _MsgError = Del.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function

#End Region

#Region "Posiciones X,Y"

  ''' <summary>
  ''' Inserts the top-level placeholder position of the warehouse in _Cols: id 0, labelled "(No
  ''' Ubicado)". The Y and Z placeholders carry this same Posicion_X_Id 0, so Insert runs this
  ''' insert first.
  ''' </summary>
  Private Function Insertar_Pocision_X() As Boolean
    Try
      Dim Ins As New TInsert(_Transaccion.Conexion()) With {.Table = "Inv_Posicion_X"}
      Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
      Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
      Ins.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
      Ins.Into("Posicion_X_Id", New TValue(0))
      Ins.Into("Posicion_X_Nombre", New TValue("(No Ubicado)"))
      Ins.Into("Posicion_X_Fec_Actualizacion", New TValue(Now()))
      If Ins.Execute Then
        Return True
      Else
        Save_Msg(Me, Ins.MSG_Error, "Insert")
        _MsgError = Ins.MSG_Error
        Return False
      End If
    Catch e As Exception
      _MsgError = e.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Inserts placeholder Y position 0 under X position 0, with the same label.
  ''' </summary>
  Private Function Insertar_Pocision_Y() As Boolean
    Try
      Dim Ins As New TInsert(_Transaccion.Conexion()) With {.Table = "Inv_Posicion_Y"}
      Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
      Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
      Ins.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
      Ins.Into("Posicion_X_Id", New TValue(0))
      Ins.Into("Posicion_Y_Id", New TValue(0))
      Ins.Into("Posicion_Y_Nombre", New TValue("(No Ubicado)"))
      Ins.Into("Posicion_Y_Fec_Actualizacion", New TValue(Now()))
      If Ins.Execute Then
        Return True
      Else
        Save_Msg(Me, Ins.MSG_Error, "Insert")
        _MsgError = Ins.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Inserts placeholder Z position 0 under X 0 and Y 0. With the two inserts before it, each new
  ''' warehouse gets a single unlocated path (0, 0, 0).
  ''' </summary>
  Private Function Insertar_Pocision_Z() As Boolean
    Try
      Dim Ins As New TInsert(_Transaccion.Conexion()) With {.Table = "Inv_Posicion_Z"}
      Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
      Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
      Ins.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
      Ins.Into("Posicion_X_Id", New TValue(0))
      Ins.Into("Posicion_Y_Id", New TValue(0))
      Ins.Into("Posicion_Z_Id", New TValue(0))
      Ins.Into("Posicion_Z_Nombre", New TValue("(No Ubicado)"))
      Ins.Into("Posicion_Z_Fec_Actualizacion", New TValue(Now()))
      If Ins.Execute Then
        Return True
      Else
        Save_Msg(Me, Ins.MSG_Error, "Insert")
        _MsgError = Ins.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Removes every X position row of the warehouse, not only the placeholder, because the filter
  ''' stops at Bodega_Id. Insert and Eliminar both run this as the last of the three position
  ''' deletes.
  ''' </summary>
  Private Function Eliminar_Pocision_X() As Boolean
    Try
      _Bitacora.Concepto = Me.GetType.Name
      Dim Del As New TDelete(_Transaccion.Conexion) With {.Table = "Inv_Posicion_X"}
      Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
      If Del.Execute Then
        Return True
      Else
        Save_Msg(Me, Del.MSG_Error, "Remove")
        _MsgError = Del.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Removes all Y position rows of the warehouse. It runs after the Z delete and before the X
  ''' delete in both callers.
  ''' </summary>
  Private Function Eliminar_Pocision_Y() As Boolean
    Try
      _Bitacora.Concepto = Me.GetType.Name
      Dim Del As New TDelete(_Transaccion.Conexion) With {.Table = "Inv_Posicion_Y"}
      Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
      If Del.Execute Then
        Return True
      Else
        Save_Msg(Me, Del.MSG_Error, "Remove")
        _MsgError = Del.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Removes all Z position rows of the warehouse. It is the first of the three position deletes in
  ''' both Insert and Eliminar.
  ''' </summary>
  Private Function Eliminar_Pocision_Z() As Boolean
    Try
      _Bitacora.Concepto = Me.GetType.Name
      Dim Del As New TDelete(_Transaccion.Conexion) With {.Table = "Inv_Posicion_Z"}
      Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
      If Del.Execute Then
        Return True
      Else
        Save_Msg(Me, Del.MSG_Error, "Remove")
        _MsgError = Del.MSG_Error
        Return False
      End If
    Catch e As Exception
      Save_Msg(Me, e.Message, e.Source)
      _MsgError = e.Message
      Return False
    End Try
  End Function

#End Region

  ''' <summary>
  ''' Copies row 0 of the first table in _Data into _Cols, so at least one row must exist; ListKey
  ''' calls it only after checking RowCount. The key columns are taken as they come. NULL text
  ''' fields become empty strings and NULL flag fields become False.
  ''' </summary>
  Protected Overrides Sub Record_Load()
    _Cols.Initialize()
    With _Data.Tables(0).Rows(0)
      _Cols.Emp_Id = .Item("Emp_Id")
      _Cols.Suc_Id = .Item("Suc_Id")
      _Cols.Bodega_Id = .Item("Bodega_Id")
      _Cols.Nombre = IIf(Not IsDBNull(.Item("Bodega_Nombre")), .Item("Bodega_Nombre"), "")
      _Cols.Email = IIf(Not IsDBNull(.Item("Bodega_Email")), .Item("Bodega_Email"), "")
      _Cols.Responsable = IIf(Not IsDBNull(.Item("Bodega_Responsable")), .Item("Bodega_Responsable"), "")
      _Cols.Default_Apartado = IIf(Not IsDBNull(.Item("Bodega_Default_Apartado")), .Item("Bodega_Default_Apartado"), False)
      _Cols.Default_Facturacion = IIf(Not IsDBNull(.Item("Bodega_Default_Facturacion")), .Item("Bodega_Default_Facturacion"), False)
      _Cols.Existencia_Disponible = IIf(Not IsDBNull(.Item("Bodega_Existencia_Disponible")), .Item("Bodega_Existencia_Disponible"), False)
      _Cols.Conversion_Automatica_Hijos_Padres = IIf(Not IsDBNull(.Item("Bodega_Conversion_Automatica_Hijos_Padres")), .Item("Bodega_Conversion_Automatica_Hijos_Padres"), False)
    End With
  End Sub
  ''' <summary>
  ''' Ids are numbered per company and branch as the highest existing id plus one. For example, if
  ''' the highest Bodega_Id is 4, the next is 5. With no rows MAX is NULL and the result is 1, and
  ''' a failed query throws with its error.
  ''' </summary>
  Protected Overrides Function GetNext_Identity() As Long
    Dim MyData As New TQuery(_Transaccion.Conexion())
    ' The maximum is aliased Maximo and read back by that name below.
    MyData.Selected(New TMax(New TField("A", "Bodega_Id"), "Maximo"))
    MyData.From(New TFrom("Bodega", "A", True))
    MyData.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
    MyData.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
    ' On success Rows(0) exists even for a branch with no warehouses, because an aggregate without
    ' GROUP BY returns one row.
    If MyData.Open Then
      If IsDBNull(MyData.Data.Rows(0).Item("Maximo")) Then
        Return 1
      Else
        Return MyData.Data.Rows(0)("Maximo") + 1
      End If
    Else
      Throw New Exception(MyData.MSG_Error)
    End If
  End Function
End Class
