' Manages rows of the Seg_Modulo_DatosActualizador_Sucursal table. Each row holds, for one
' company, branch and module, an updater URL, a force-update flag, an FTP flag, a user, a
' password, an active flag and an update date. Every command takes its key (Emp_Id, Suc_id,
' Modulo_Id) and its values from the shared _Cols record and runs on the connection of the
' inherited _Transaccion. On failure a command returns False after logging through MENSAJES and
' copying the message into _MsgError. Single-row reads copy row 0 of _Data back into _Cols through
' Record_Load. The bulk assignment methods delete a company's or branch's rows, then insert one
' row per module and branch, with a derived URL and an encoded password.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.Seguridad
Public Class TSegDatosActualizador
   Inherits TManagerTable
   ''' <summary>
   ''' Shared record for every command in the class: each one reads its key and values from it, and
   ''' Record_Load and Initialize overwrite it.
   ''' </summary>
   Private _Cols As New TRegDatosActualizador
   Public Sub New(ByVal pConexion As Acceso_Generico)
      MyBase.New(pConexion)
   End Sub

   ''' <summary>
   ''' The setter replaces the whole record, so later commands use the new instance's key and
   ''' values.
   ''' </summary>
   Public Property Col() As TRegDatosActualizador
      Get
         Return _Cols
      End Get
      Set(ByVal value As TRegDatosActualizador)
         _Cols = value
      End Set
   End Property
   ''' <summary>
   ''' Writes the full row from Col. The password goes in exactly as Col holds it, with no call to
   ''' Encriptar.
   ''' </summary>
   Public Overrides Function Insert() As Boolean
      Try
         Dim mInsert As TInsert = New TInsert(_Transaccion.Conexion)
         mInsert.Table = "Seg_Modulo_DatosActualizador_Sucursal"
         mInsert.Into("Emp_Id", New TValue(Col.Emp_Id))
         mInsert.Into("Suc_id", New TValue(Col.Suc_id))
         mInsert.Into("Modulo_Id", New TValue(Col.Modulo_Id))
         mInsert.Into("Url_Actualizador", New TValue(Col.URLActualizador))
         mInsert.Into("Forzar_Actualizacion", New TValue(Col.ForzarActualizacion))
         mInsert.Into("Ftp", New TValue(Col.Ftp))
         mInsert.Into("Usuario", New TValue(Col.Usuario))
         mInsert.Into("Password", New TValue(Col.Password))
         mInsert.Into("Activo", New TValue(Col.Activo))
         mInsert.Into("Modulo_Fec_Actualizacion", New TValue(Col.Fec_Actualizacion))
         If mInsert.Execute() Then
            Return True
         Else
            ' The database error is both logged and kept in _MsgError, so callers can read it
            ' after a False result.
            MENSAJES.Save_Msg(Me, mInsert.MSG_Error, "Insert")
            _MsgError = mInsert.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "Insert")
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Overwrites every non-key column of the row matched by the three key columns in Col. The key
   ''' columns themselves are never changed here.
   ''' </summary>
   Public Overrides Function Modify() As Boolean
      Try
         Dim update As TUpdate = New TUpdate(_Transaccion.Conexion)
         update.Table = "Seg_Modulo_DatosActualizador_Sucursal"
         update.SetValue("Url_Actualizador", New TValue(Col.URLActualizador))
         update.SetValue("Forzar_Actualizacion", New TValue(Col.ForzarActualizacion))
         update.SetValue("Activo", New TValue(Col.Activo))
         update.SetValue("Ftp", New TValue(Col.Ftp))
         update.SetValue("Usuario", New TValue(Col.Usuario))
         update.SetValue("Password", New TValue(Col.Password))
         update.SetValue("Modulo_Fec_Actualizacion", New TValue(Col.Fec_Actualizacion))
         update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
         update.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Col.Suc_id))
         update.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(Col.Modulo_Id))
         If update.Execute() Then
            Return True
         Else
            MENSAJES.Save_Msg(Me, update.MSG_Error, "Update")
            _MsgError = update.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "Update")
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Deletes the single row identified by the three key values in Col.
   ''' </summary>
   Public Overrides Function Remove() As Boolean
      Try
         Dim del As TDelete = New TDelete(_Transaccion.Conexion)
         del.Table = "Seg_Modulo_DatosActualizador_Sucursal"
         del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
         del.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Col.Suc_id))
         del.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(Col.Modulo_Id))
         If del.Execute Then
            Return True
         Else
            MENSAJES.Save_Msg(Me, del.MSG_Error, "Remove")
            _MsgError = del.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "Remove")
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Reads the row for Col's full key. On success Record_Load copies it into Col. With no match,
   ''' Col is reset, _Eof is set and the method returns False.
   ''' </summary>
   Public Overrides Function ListKey() As Boolean
      Try
         Dim select1 As TQuery = New TQuery(_Transaccion.Conexion)

         select1.Selected(New TField("A", "Emp_Id"))
         select1.Selected(New TField("A", "Suc_id"))
         select1.Selected(New TField("A", "Modulo_Id"))
         select1.Selected(New TField("A", "Url_Actualizador"))
         select1.Selected(New TField("A", "Forzar_Actualizacion"))
         select1.Selected(New TField("A", "Activo"))
         select1.Selected(New TField("A", "Ftp"))
         select1.Selected(New TField("A", "Usuario"))
         select1.Selected(New TField("A", "Password"))
         select1.Selected(New TField("A", "Modulo_Fec_Actualizacion"))

         select1.From(New TFrom("Seg_Modulo_DatosActualizador_Sucursal", "A", True))
         select1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
         select1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Col.Suc_id))
         select1.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(Col.Modulo_Id))
         If select1.Open Then
            If select1.RowCount > 0 Then
               _Eof = False
               ' Record_Load reads _Data.Tables(0), so it relies on the table added next being the
               ' first one after Clear.
               Me.Clear()
               _Data.Tables.Add(select1.Data)
               Record_Load()
               Return True
            Else
               _Eof = True
               _MsgError = "No hay datos"
               _Cols.Initialize()
               Return False
            End If
         Else
            MENSAJES.Save_Msg(Me, select1.MSG_Error, "ListKey")
            _MsgError = select1.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "ListKey")
         _MsgError = ex.Message
         Return False
      End Try
   End Function


   ''' <summary>
   ''' Runs the same full-key query as ListKey, but the Param filter is not used. It keeps the
   ''' result in _Data without loading Col and returns True even for zero rows; callers check _Eof
   ''' to tell the two cases apart.
   ''' </summary>
   Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
      Try
         Dim select1 As TQuery = New TQuery(_Transaccion.Conexion)
         select1.Selected(New TField("A", "Emp_Id"))
         select1.Selected(New TField("A", "Suc_id"))
         select1.Selected(New TField("A", "Modulo_Id"))
         select1.Selected(New TField("A", "Url_Actualizador"))
         select1.Selected(New TField("A", "Forzar_Actualizacion"))
         select1.Selected(New TField("A", "Activo"))
         select1.Selected(New TField("A", "Ftp"))
         select1.Selected(New TField("A", "Usuario"))
         select1.Selected(New TField("A", "Password"))
         select1.Selected(New TField("A", "Modulo_Fec_Actualizacion"))
         select1.From(New TFrom("Seg_Modulo_DatosActualizador_Sucursal", "A", True))
         select1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
         select1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Col.Suc_id))
         select1.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(Col.Modulo_Id))

         If select1.Open Then
            _Eof = select1.RowCount <= 0
            Me.Clear()
            _Data.Tables.Add(select1.Data)
            _MsgError = ""
            ' Col is reset rather than loaded, so after List the key values are gone and must be
            ' set again before any key-based command.
            _Cols.Initialize()
            Return True
         Else
            MENSAJES.Save_Msg(Me, select1.MSG_Error, "List")
            _MsgError = select1.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "List")
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Clears the force-update flag for Col's key and stamps the current time. Failures are logged
   ''' under the name "Update".
   ''' </summary>
   Public Function LimpiarForzarActualizador() As Boolean
      Try
         Dim update As TUpdate = New TUpdate(_Transaccion.Conexion)
         update.Table = "Seg_Modulo_DatosActualizador_Sucursal"
         update.SetValue("Forzar_Actualizacion", New TValue(False))
         update.SetValue("Modulo_Fec_Actualizacion", New TValue(Now()))
         update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
         update.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Col.Suc_id))
         update.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(Col.Modulo_Id))
         If update.Execute() Then
            Return True
         Else
            MENSAJES.Save_Msg(Me, update.MSG_Error, "Update")
            _MsgError = update.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "Update")
         _MsgError = ex.Message
         Return False
      End Try
   End Function


#Region "Metodos_Especiales"
   ''' <summary>
   ''' Rebuilds a company's whole configuration. It deletes every row for Col.Emp_Id, then inserts
   ''' one row for each pairing of a module (other than id 1) with a branch of that company. Col
   ''' supplies the base URL, FTP flag, user, plain password and active flag.
   ''' </summary>
   Public Function AsignarConfiguracionAll() As Boolean
      Try
         ' If the delete fails, RemoveAll has already logged the error, so this branch just
         ' returns False.
         If RemoveAll() Then
            Dim mSql As TQuery = New TQuery(_Transaccion.Conexion)
            mSql.Selected(New TField("A", "Modulo_Id"))
            mSql.Selected(New TField("A", "Modulo_Nombre"))
            mSql.Selected(New TField("B", "Suc_Id"))
            ' The two From clauses have no join condition, so the result is every module paired
            ' with every branch that passes the filters. For example, 3 modules and 2 branches
            ' give 6 rows to insert.
            mSql.From(New TFrom("Seg_Modulo", "A", True))
            mSql.From(New TFrom("Sucursal", "B", True))
            mSql.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Diferente, New TValue("1"))
            mSql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If mSql.Open Then
               Dim dr As DataRow
               ' If the query returns no rows, the loop is skipped and the method returns True
               ' with the company's rows only deleted.
               For Each dr In mSql.Data.Rows
                  Dim Modulo As Integer = CInt(dr.Item("Modulo_Id"))
                  Dim NombreCarpeta As String
                  Select Case Modulo
                     Case 2
                        NombreCarpeta = "FACTURACION"
                     Case Else
                        ' The folder name comes from the module name: the "WELVAVEX -" prefix is
                        ' removed, the rest is trimmed and spaces are dropped. For example,
                        ' "WELVAVEX - Control Stock" becomes "ControlStock". Module 2 always uses
                        ' the fixed name instead.
                        NombreCarpeta = dr.Item("Modulo_Nombre").ToString.Replace("WELVAVEX -", "").Trim().Replace(" ", "")
                  End Select


                  Dim insert As TInsert = New TInsert(_Transaccion.Conexion)
                  insert.Table = "Seg_Modulo_DatosActualizador_Sucursal"
                  insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                  insert.Into("Suc_id", New TValue(dr.Item("Suc_Id")))
                  insert.Into("Modulo_Id", New TValue(dr.Item("Modulo_Id")))
                  insert.Into("Url_Actualizador", New TValue(_Cols.URLActualizador & "/" & NombreCarpeta))
                  insert.Into("Forzar_Actualizacion", New TValue(False))
                  insert.Into("Ftp", New TValue(_Cols.Ftp))
                  insert.Into("Usuario", New TValue(_Cols.Usuario))
                  ' The password is stored encoded; ListKey_x_Sucursal decodes it with
                  ' Desencriptar when reading it back.
                  insert.Into("Password", New TValue(Encriptar(_Cols.Password)))
                  insert.Into("Activo", New TValue(_Cols.Activo))
                  insert.Into("Modulo_Fec_Actualizacion", New TValue(Now()))

                  ' The first failed insert stops the loop and returns False. The rows deleted and
                  ' inserted before it are not restored by this method.
                  If Not insert.Execute() Then
                     MENSAJES.Save_Msg(Me, insert.MSG_Error, "AsignarConfiguracionAll")
                     _MsgError = insert.MSG_Error
                     Return False
                  End If
               Next
            Else
               MENSAJES.Save_Msg(Me, mSql.MSG_Error, "AsignarConfiguracionAll")
               _MsgError = mSql.MSG_Error
               Return False
            End If
         Else
            Return False
         End If
         Return True
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "AsignarConfiguracionAll")
         _MsgError = ex.Message
         Return False
      End Try
   End Function


   ''' <summary>
   ''' Loads one row for Col's company and branch, whatever its module, and then replaces
   ''' Col.Password with the decoded text. No ordering is set, so which module's row is returned is
   ''' up to the database.
   ''' </summary>
   Public Function ListKey_x_Sucursal() As Boolean
      Try
         Dim select1 As TQuery = New TQuery(_Transaccion.Conexion)

         ' Top = 1 limits the read to a single row, matching Record_Load, which only ever reads
         ' row 0.
         select1.Top = 1
         select1.Selected(New TField("A", "Emp_Id"))
         select1.Selected(New TField("A", "Suc_id"))
         select1.Selected(New TField("A", "Modulo_Id"))
         select1.Selected(New TField("A", "Url_Actualizador"))
         select1.Selected(New TField("A", "Forzar_Actualizacion"))
         select1.Selected(New TField("A", "Activo"))
         select1.Selected(New TField("A", "Ftp"))
         select1.Selected(New TField("A", "Usuario"))
         select1.Selected(New TField("A", "Password"))
         select1.Selected(New TField("A", "Modulo_Fec_Actualizacion"))
         select1.From(New TFrom("Seg_Modulo_DatosActualizador_Sucursal", "A", True))
         select1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
         select1.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Col.Suc_id))
         If select1.Open Then
            If select1.RowCount > 0 Then
               _Eof = False
               Me.Clear()
               _Data.Tables.Add(select1.Data)
               Record_Load()
               ' Decodes row 0's stored password so callers receive plain text. A DBNull value
               ' here makes CStr throw, and the Catch below turns that into False.
               _Cols.Password = Desencriptar(CStr(_Data.Tables(0).Rows(0).Item("Password")))
               Return True
            Else
               _Eof = True
               _MsgError = "No hay datos"
               _Cols.Initialize()
               Return False
            End If
         Else
            MENSAJES.Save_Msg(Me, select1.MSG_Error, "ListKey_x_Sucursal")
            _MsgError = select1.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "ListKey_x_Sucursal")
         _MsgError = ex.Message
         Return False
      End Try
   End Function


   ''' <summary>
   ''' Same rebuild as AsignarConfiguracionAll, limited to the branch in Col.Suc_id. The existing
   ''' rows for that branch are deleted first.
   ''' </summary>
   Public Function AsignarConfiguracionxSucursal() As Boolean
      Try
         If RemovexSucursal() Then
            ' With a blank base URL the method stops after the delete and returns True, which
            ' leaves the branch with no rows. A Nothing URL makes Trim throw, and the Catch turns
            ' that into False.
            If _Cols.URLActualizador.Trim <> "" Then
               Dim mSql As TQuery = New TQuery(_Transaccion.Conexion)
               mSql.Selected(New TField("A", "Modulo_Id"))
               mSql.Selected(New TField("A", "Modulo_Nombre"))
               mSql.Selected(New TField("B", "Suc_Id"))
               mSql.From(New TFrom("Seg_Modulo", "A", True))
               mSql.From(New TFrom("Sucursal", "B", True))
               mSql.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Diferente, New TValue("1"))
               mSql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
               ' The extra branch filter limits the cross product to one branch, so it yields one
               ' row per module other than id 1.
               mSql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

               If mSql.Open Then
                  Dim dr As DataRow
                  For Each dr In mSql.Data.Rows
                     Dim Modulo As Integer = CInt(dr.Item("Modulo_Id"))
                     Dim NombreCarpeta As String
                     Select Case Modulo
                        Case 2
                           NombreCarpeta = "FACTURACION"
                        Case Else
                           NombreCarpeta = dr.Item("Modulo_Nombre").ToString.Replace("WELVAVEX -", "").Trim().Replace(" ", "")
                     End Select


                     Dim insert As TInsert = New TInsert(_Transaccion.Conexion)
                     insert.Table = "Seg_Modulo_DatosActualizador_Sucursal"
                     insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                     insert.Into("Suc_id", New TValue(dr.Item("Suc_Id")))
                     insert.Into("Modulo_Id", New TValue(dr.Item("Modulo_Id")))
                     insert.Into("Url_Actualizador", New TValue(_Cols.URLActualizador & "/" & NombreCarpeta))
                     insert.Into("Forzar_Actualizacion", New TValue(False))
                     insert.Into("Ftp", New TValue(_Cols.Ftp))
                     insert.Into("Usuario", New TValue(_Cols.Usuario))
                     insert.Into("Password", New TValue(Encriptar(_Cols.Password)))
                     insert.Into("Activo", New TValue(_Cols.Activo))
                     insert.Into("Modulo_Fec_Actualizacion", New TValue(Now()))

                     If Not insert.Execute() Then
                        MENSAJES.Save_Msg(Me, insert.MSG_Error, "AsignarConfiguracionxSucursal")
                        _MsgError = insert.MSG_Error
                        Return False
                     End If
                  Next
               Else
                  MENSAJES.Save_Msg(Me, mSql.MSG_Error, "AsignarConfiguracionxSucursal")
                  _MsgError = mSql.MSG_Error
                  Return False
               End If
            End If
         Else
            Return False
         End If
         Return True
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "AsignarConfiguracionAll")
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Sets the force-update flag for Col's key and stamps the current time. It mirrors
   ''' LimpiarForzarActualizador.
   ''' </summary>
   Public Function AsignarForzarActualizador() As Boolean
      Try
         Dim update As TUpdate = New TUpdate(_Transaccion.Conexion)
         update.Table = "Seg_Modulo_DatosActualizador_Sucursal"
         update.SetValue("Forzar_Actualizacion", New TValue(True))
         update.SetValue("Modulo_Fec_Actualizacion", New TValue(Now()))
         update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
         update.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Col.Suc_id))
         update.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(Col.Modulo_Id))
         If update.Execute() Then
            Return True
         Else
            MENSAJES.Save_Msg(Me, update.MSG_Error, "AsignarForzarActualizador")
            _MsgError = update.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "AsignarForzarActualizador")
         _MsgError = ex.Message
         Return False
      End Try
   End Function
#End Region

   ''' <summary>
   ''' Copies row 0 of the first table in _Data into _Cols. Callers must make sure at least one row
   ''' exists. A DBNull in any column makes its conversion throw, and the calling method's Catch
   ''' reports that as False. The password is copied as stored, without decoding.
   ''' </summary>
   Protected Overrides Sub Record_Load()
      _Cols.Initialize()
      Dim mRow As DataRow
      mRow = _Data.Tables(0).Rows(0)
      _Cols.Emp_Id = CInt(mRow.Item("Emp_Id"))
      _Cols.Suc_id = CInt(mRow.Item("Suc_id"))
      _Cols.Modulo_Id = CInt(mRow.Item("Modulo_Id"))
      _Cols.URLActualizador = CStr(mRow.Item("Url_Actualizador"))
      _Cols.ForzarActualizacion = CBool(mRow.Item("Forzar_Actualizacion"))
      _Cols.Activo = CBool(mRow.Item("Activo"))
      _Cols.Ftp = CBool(mRow.Item("Ftp"))
      _Cols.Usuario = CStr(mRow.Item("Usuario"))
      _Cols.Password = CStr(mRow.Item("Password"))
      _Cols.Fec_Actualizacion = CDate(mRow.Item("Modulo_Fec_Actualizacion"))
      mRow = Nothing
   End Sub

   ''' <summary>
   ''' Returns the highest matching Modulo_Id plus one, or 1 when the maximum is DBNull because no
   ''' rows match. For example, a maximum of 5 gives 6. A failed query throws instead of returning a
   ''' value.
   ''' </summary>
   Protected Overrides Function GetNext_Identity() As Long
      Dim mSql As TQuery = New TQuery(_Transaccion.Conexion)
      mSql.Selected(New TMax(New TField("A", " Modulo_Id"), "Maximo"))
      mSql.From(New TFrom("Seg_Modulo_DatosActualizador_Sucursal", "A", True))
      mSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      mSql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
      mSql.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
      If mSql.Open() Then
         If IsDBNull(mSql.Data.Rows(0).Item("Maximo")) Then
            Return 1
         Else
            Return CLng(mSql.Data.Rows(0).Item("Maximo") + 1)
         End If
      Else
         Throw New Exception(mSql.MSG_Error)
      End If
   End Function


   ''' <summary>
   ''' Deletes every row for Col.Emp_Id in all branches and modules. AsignarConfiguracionAll calls
   ''' it first.
   ''' </summary>
   Private Function RemoveAll() As Boolean
      Try
         Dim del As TDelete = New TDelete(_Transaccion.Conexion)
         del.Table = "Seg_Modulo_DatosActualizador_Sucursal"
         del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
         If del.Execute Then
            Return True
         Else
            MENSAJES.Save_Msg(Me, del.MSG_Error, "RemoveAll")
            _MsgError = del.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "RemoveAll")
         _MsgError = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Deletes every row for Col's company and branch across all modules.
   ''' AsignarConfiguracionxSucursal calls it first.
   ''' </summary>
   Private Function RemovexSucursal() As Boolean
      Try
         Dim del As TDelete = New TDelete(_Transaccion.Conexion)
         del.Table = "Seg_Modulo_DatosActualizador_Sucursal"
         del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
         del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
         If del.Execute Then
            Return True
         Else
            MENSAJES.Save_Msg(Me, del.MSG_Error, "RemovexSucursal")
            _MsgError = del.MSG_Error
            Return False
         End If
      Catch ex As Exception
         MENSAJES.Save_Msg(Me, ex.Message, "RemovexSucursal")
         _MsgError = ex.Message
         Return False
      End Try
   End Function

#Region "CriptografiaLocal"
   ''' <summary>
   ''' Encodes each character as a block: first the digit count of its character code times two,
   ''' then the code itself. Each block is placed in front of the blocks already built, so the
   ''' blocks end up in reverse order. For example, "AB" gives "466" + "465" = "466465".
   ''' </summary>
   Private Function Encriptar(ByVal Clave As String) As String
      Dim sNx As String = ""
      Dim lNx As Integer = Len(Clave)
      ' An empty Clave skips the loop and returns an empty string.
      For sh As Integer = 1 To lNx
         sNx = Trim(Str(Len(Trim(Str(Asc(Mid$(Clave, sh, 1)))) * 2))) + Trim(Str(Asc(Mid$(Clave, sh, 1)))) + sNx
      Next
      Encriptar = sNx
   End Function

   ''' <summary>
   ''' Reverses Encriptar. It reads blocks from the left and puts each decoded character in front of
   ''' the text built so far, which restores the original order. An empty input returns "" at once.
   ''' </summary>
   Private Shared Function Desencriptar(ByVal Clave As String) As String
      If Clave = "" Then Return ""
      Dim sGag As String = ""
      Dim sVuelta As String = Clave
      Dim sVueltaEstatica As String = sVuelta
      Do Until Trim(sVuelta) = ""
         ' The first digit, halved, is the length of the code that follows. In "466465", 4/2 = 2
         ' gives "66", which is "B".
         sGag = Chr(CInt(Mid$(sVuelta, 2, CInt(CDbl(Mid$(sVuelta, 1, 1)) / 2)))) + sGag ' Convert to character 
         ' Moves past the block just read: the prefix digit plus the code, starting at position
         ' d/2 + 2. For "466465" that is position 4, which leaves "465" and then "A", so the
         ' result is "AB".
         sVuelta = Mid$(sVuelta, CInt(Val(Mid$(sVuelta, 1, 1)) / 2 + 2))
      Loop
      ' sVueltaEstatica holds all of Clave, so this Replace yields just the decoded text in sGag.
      Dim result As String = Clave.Replace(sVueltaEstatica, sGag)
      Return result
   End Function
#End Region

End Class
End Namespace
