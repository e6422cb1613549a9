' Manages rows of the Codigo_Area table for one company: insert, update, delete, lookup by key and
' filtered listings, all built with the query-builder commands on the inherited transaction's
' connection. The Col record carries the key (Emp_Id, Codigo_Id) and the field values into every
' command, and ListKey refills it through Record_Load. Insert and Modify first ask for the code
' currently flagged as default, so a second default code for the same company is refused here.
' Insert also checks that the key is not already taken. Errors are logged with Save_Msg and left
' in _MsgError, and the methods return False, Nothing or 0 instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TCodigoArea : Inherits TManagerTable

   'Campos de la tabla
   Private _Cols As New TRegCodigoArea
   ''' <summary>
   ''' Shared record for every operation. Set Emp_Id and Codigo_Id before calling Insert, Modify,
   ''' Remove or ListKey, because each of them builds its filters from these two fields.
   ''' </summary>
   Public Property Col() As TRegCodigoArea
      Get
         Return Me._Cols
      End Get
      Set(ByVal _Valor As TRegCodigoArea)
         Me._Cols = _Valor
      End Set
   End Property
   Sub New(ByVal pConexion As Acceso_Generico)
      MyBase.New(pConexion)
   End Sub

   Dim _Bitacora As New TBitacoraSQL

   ''' <summary>
   ''' Runs three steps in order: the default check, the existence check, then the insert. Example:
   ''' if Col.Codigo_Defecto is True and code 5 is already the default, _MsgError becomes "Default
   ''' 5" and nothing is written.
   ''' </summary>
   Public Overrides Function Insert() As Boolean
      Try
         Dim Celda As Integer
         ' Celda is 0 when no row is flagged default, and also when the lookup failed. That is why
         ' the test below only treats values greater than 0 as an existing default.
         Celda = Obtiene_Codigo_Defecto()

         If Me._Cols.Codigo_Defecto Then
            If Obtiene_Codigo_Defecto() > 0 Then
               _MsgError = "Default " & Celda
               Return False
            End If
         End If

         ' Existe_Codigo_Area also answers True when its query cannot open, so the insert is
         ' skipped in that case too. On this branch the function ends without an explicit Return,
         ' so it yields False.
         If Not Existe_Codigo_Area(Me._Cols.Emp_Id, Me._Cols.Codigo_Id) Then
            Dim Cmd As New TInsert(Me._Transaccion.Conexion)
            With Cmd
               .Table = "Codigo_Area"
               .Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
               .Into("Codigo_Id", New TValue(Me._Cols.Codigo_Id))
               .Into("Codigo_Nombre_Pais", New TValue(Me._Cols.Codigo_Nombre_Pais))
               .Into("Codigo_Defecto", New TValue(Me._Cols.Codigo_Defecto))
               ' The update date comes from the local clock, not from Col.
               .Into("Codigo_Fecha_Actualizacion", New TValue(Now))
               .Into("Codigo_Activo", New TValue(Me._Cols.Codigo_Activo))
               .Into("Codigo_Usuario_Modifica", New TValue(Me._Cols.Codigo_Usuario_Modifica))

               If .Execute Then
                  Return True
               Else
                  Save_Msg(Me, .MSG_Error, "Insert")
                  _MsgError = .MSG_Error
                  Return False
               End If
            End With
         Else
            _MsgError = "Existe"
         End If
      Catch Ex As Exception
         Save_Msg(Me, Ex.Message, Ex.Source)
         _MsgError = Ex.Message
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Changes only the non-key columns; Emp_Id and Codigo_Id are used only to locate the row. There
   ''' is no existence check here, unlike Insert.
   ''' </summary>
   Public Overrides Function Modify() As Boolean
      Try
         Dim cmd As New TUpdate(Me._Transaccion.Conexion)
         Dim Celda As Integer
         Celda = Obtiene_Codigo_Defecto()

         If Me._Cols.Codigo_Defecto Then
            ' Re-saving the row that is already the default is allowed. Example: Celda = 5 with
            ' Codigo_Id = 5 passes, while Codigo_Id = 7 fails with "Default 5".
            If Obtiene_Codigo_Defecto() > 0 AndAlso Not Me._Cols.Codigo_Id = Celda Then
               _MsgError = "Default " & Celda
               Return False
            End If
         End If

         With cmd
            .Table = "Codigo_Area"
            .SetValue("Codigo_Nombre_Pais", New TValue(Me._Cols.Codigo_Nombre_Pais))
            .SetValue("Codigo_Defecto", New TValue(Me._Cols.Codigo_Defecto))
            .SetValue("Codigo_Fecha_Actualizacion", New TValue(Now))
            .SetValue("Codigo_Activo", New TValue(Me._Cols.Codigo_Activo))
            .SetValue("Codigo_Usuario_Modifica", New TValue(Me._Cols.Codigo_Usuario_Modifica))

            .Where(New TField("Emp_Id"), , (New TValue(Me._Cols.Emp_Id)))
            .Where(New TField("Codigo_Id"), , (New TValue(Me._Cols.Codigo_Id)))

            If .Execute Then
               Return True
            Else
               Save_Msg(Me, .MSG_Error, "Modify")
               _MsgError = .MSG_Error
               Return False
            End If
         End With
      Catch Ex As Exception
         Save_Msg(Me, Ex.Message, Ex.Source)
         _MsgError = Ex.Message
         Return False
      End Try
   End Function
   ''' <summary>
   ''' The row's Consecutivo is read before the delete, because the row no longer exists afterwards.
   ''' The value is needed for the deletion log record.
   ''' </summary>
   Public Overrides Function Remove() As Boolean
      Try
         Dim cmd As New TDelete(Me._Transaccion.Conexion)
         Dim Consecutivo As Integer = Obtiene_Consecutivo(Me._Cols.Emp_Id, Me._Cols.Codigo_Id)
         With cmd
            .Table = "Codigo_Area"
            .Where(New TField("Emp_Id"), , (New TValue(Me._Cols.Emp_Id)))
            .Where(New TField("Codigo_Id"), , (New TValue(Me._Cols.Codigo_Id)))

            If .Execute Then
               Try
                  ' A deletion record is written only when a row was actually removed. Any failure
                  ' while writing it, including the exception thrown below, is caught by the inner
                  ' Try and discarded, so Remove still returns True.
                  If .RowAfected > 0 Then
                     Dim BTB As New TBitTablaBorrar(Me._Transaccion.Conexion)
                     BTB.Col.Tabla_Nombre = "Codigo_Area"
                     BTB.Col.Consecutivo = Consecutivo

                     If Not BTB.Insert Then
                        Throw New Exception(BTB.MSG_Error)
                     End If
                  End If
               Catch ex As Exception
               End Try

               Return True
            Else
               Save_Msg(Me, .MSG_Error, "Remove")
               _MsgError = .MSG_Error
               Return False
            End If
         End With

      Catch Ex As Exception
         Save_Msg(Me, Ex.Message, Ex.Source)
         _MsgError = Ex.Message
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Loads the single row matching the key in Col into _Data and then into Col. When no row
   ''' matches, _Eof is set, Col is reset and the method returns False.
   ''' </summary>
   Public Overrides Function ListKey() As Boolean
      Try
         Dim Cmd As New TQuery(Me._Transaccion.Conexion)
         With Cmd
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Codigo_Id"))
            .Selected(New TField("A", "Codigo_Nombre_Pais"))
            .Selected(New TField("A", "Codigo_Defecto"))
            .Selected(New TField("A", "Codigo_Activo"))
            .Selected(New TField("A", "Codigo_Fecha_Actualizacion"))
            .Selected(New TField("A", "Codigo_Usuario_Modifica"))

            .From(New TFrom("Codigo_Area", "A", True))

            .Where(New TField("Emp_Id"), , (New TValue(Me._Cols.Emp_Id)))
            .Where(New TField("Codigo_Id"), , (New TValue(Me._Cols.Codigo_Id)))

            If .Open Then
               If Cmd.RowCount > 0 Then
                  _Eof = False
                  ' Clear comes before the Add so the new result becomes table 0, which is the
                  ' table Record_Load reads.
                  Me.Clear()
                  _Data.Tables.Add(Cmd.Data)
                  Me.Record_Load()
                  Return True
               Else
                  _Eof = True
                  _MsgError = "No hay datos"
                  Me._Cols.Initialize()
                  Return False
               End If
            Else
               Save_Msg(Me, .MSG_Error, "ListKey")
               _MsgError = .MSG_Error
               Return False
            End If
         End With
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Lists only active rows (Codigo_Activo = 1) for Param.Empresa, ordered by Codigo_Id. An empty
   ''' result still returns True, with _Eof set to True.
   ''' </summary>
   Public Overrides Function [List](ByVal Param As ParamFilter) As Boolean
      Try

         Dim Cmd As New TQuery(Me._Transaccion.Conexion)
         With Cmd

            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Codigo_Id", "Codigo_Id"))
            .Selected(New TField("A", "Codigo_Nombre_Pais", "Codigo_Nombre_Pais"))
            .Selected(New TField("A", "Codigo_Defecto", "Codigo_Defecto"))
            .Selected(New TField("A", "Codigo_Activo", "Codigo_Activo"))
            .Selected(New TField("A", "Codigo_Fecha_Actualizacion", "Codigo_Fecha_Actualizacion"))
            .Selected(New TField("A", "Codigo_Usuario_Modifica", "Codigo_Usuario_Modifica"))

            .From(New TFrom("Codigo_Area", "A", True))

            .Where(New TField("A", "Emp_Id"), , (New TValue(Param.Empresa)))
            .Where(New TField("A", "Codigo_Activo"), , (New TValue(1)))
            .OrdenBy(New TField("A", "Codigo_Id"), TipoOrden.Ascendente)

            If .Open Then
               _Eof = (Cmd.RowCount <= 0)
               Me.Clear()
               _Data.Tables.Add(Cmd.Data)
               _MsgError = ""
               ' Col is reset because a list result does not represent one current row.
               Me._Cols.Initialize()
               Return True
            Else
               Save_Msg(Me, .MSG_Error, "List")
               _MsgError = .MSG_Error
               Return False
            End If
         End With
      Catch Ex As Exception
         Save_Msg(Me, Ex.Message, Ex.Source)
         _MsgError = Ex.Message
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Returns typed records instead of filling _Data, and does not filter on Codigo_Activo. ByID
   ''' adds an exact Codigo_Id match and ByNombre adds a Parecido match on the name. Any other
   ''' TipoFiltro keeps only the company filter.
   ''' </summary>
   Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegCodigoArea)
      Try
         Dim cmd As New TQuery(Me._Transaccion.Conexion)
         Dim Retorno As New List(Of TRegCodigoArea)

         With cmd
            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Codigo_Id", "Codigo_Id"))
            .Selected(New TField("A", "Codigo_Nombre_Pais", "Codigo_Nombre_Pais"))
            .Selected(New TField("A", "Codigo_Defecto", "Codigo_Defecto"))
            .Selected(New TField("A", "Codigo_Activo", "Codigo_Activo"))
            .Selected(New TField("A", "Codigo_Fecha_Actualizacion", "Codigo_Fecha_Actualizacion"))
            .Selected(New TField("A", "Codigo_Usuario_Modifica", "Codigo_Usuario_Modifica"))
            .From(New TFrom("Codigo_Area", "A", True))

            .Where(New TField("A", "Emp_Id"), , (New TValue(Param.Empresa)))

            If (Param.TipoFiltro = TParam.ByID) Then
               .Where(New TField("A", "Codigo_Id"), , (New TValue(Param.Id)))
            ElseIf (Param.TipoFiltro = TParam.ByNombre) Then
               .Where(New TField("A", "Codigo_Nombre_Pais"), OperadoresFiltros.Parecido, (New TConjunto(Param.Nombre)))
            End If

            .OrdenBy(New TField("A", "Codigo_Id"), TipoOrden.Ascendente)

            ' Columns are assigned as they come, without the DBNull checks that Record_Load uses.
            ' A conversion error, or a query that fails to open, ends in the Catch, which returns
            ' Nothing. A query with no rows returns an empty list.
            If cmd.Open Then
               'Datos
               Retorno = (From A As Object In cmd.Data.Rows
                      Select New TRegCodigoArea With {
                         .Emp_Id = A("Emp_Id"),
                         .Codigo_Id = A("Codigo_Id"),
                         .Codigo_Nombre_Pais = A("Codigo_Nombre_Pais"),
                         .Codigo_Defecto = A("Codigo_Defecto"),
                         .Codigo_Activo = A("Codigo_Activo"),
                         .Codigo_Fecha_Actualizacion = A("Codigo_Fecha_Actualizacion"),
                         .Codigo_Usuario_Modifica = A("Codigo_Usuario_Modifica")
                      }).ToList

               Return Retorno
            Else
               Throw New Exception(.MSG_Error)
            End If
         End With
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Precondition: _Data has a first table with at least one row; ListKey only calls this after
   ''' checking RowCount. A null name becomes "", and a null default or active flag becomes False.
   ''' The remaining columns are assigned directly.
   ''' </summary>
   Protected Overrides Sub Record_Load()
      Me._Cols.Initialize()

      With Me._Data.Tables(0).Rows(0)
         _Cols.Emp_Id = .Item("Emp_Id")
         _Cols.Codigo_Id = .Item("Codigo_Id")
         _Cols.Codigo_Nombre_Pais = IIf(Not IsDBNull(.Item("Codigo_Nombre_Pais")), .Item("Codigo_Nombre_Pais"), "")
         _Cols.Codigo_Defecto = IIf(Not IsDBNull(.Item("Codigo_Defecto")), .Item("Codigo_Defecto"), False)
         _Cols.Codigo_Activo = IIf(Not IsDBNull(.Item("Codigo_Activo")), .Item("Codigo_Activo"), False)
         _Cols.Codigo_Fecha_Actualizacion = .Item("Codigo_Fecha_Actualizacion")
         _Cols.Codigo_Usuario_Modifica = .Item("Codigo_Usuario_Modifica")


      End With
   End Sub
   ''' <summary>
   ''' The next code is one more than the highest Codigo_Id within the company. Example: a maximum
   ''' of 12 gives 13. A company with no rows, where MAX is null, gives 1, and so does a query that
   ''' fails to open.
   ''' </summary>
   Protected Overrides Function GetNext_Identity() As Long
      Dim Cmd As New TQuery(Me._Transaccion.Conexion)
      With Cmd
         .Selected(New TMax(New TField("A", "Codigo_Id"), "Maximo"))
         .From(New TFrom("Codigo_Area", "A", True))
         .Where(New TField("Emp_Id"), , (New TValue(Me._Cols.Emp_Id)))
         If .Open Then
            If IsDBNull(Cmd.Data.Rows(0).Item("Maximo")) Then
               Return 1
            End If
            Return Cmd.Data.Rows(0).Item("Maximo") + 1
         End If
      End With
      Return 1
   End Function


   ''' <summary>
   ''' Returns True when a row with this key is found and False when none is. A query that fails to
   ''' open also returns True, together with a message, so Insert treats it as a conflict. In the
   ''' Catch, Nothing converts to False for a Boolean.
   ''' </summary>
   Private Function Existe_Codigo_Area(ByVal pEmp_Id As Integer, ByVal pCodigo_Id As Integer) As Boolean
      Try
         Dim cmd As New TQuery(Me._Transaccion.Conexion)
         Dim Retorno As New List(Of TRegCodigoArea)
         With cmd
            .Selected(New TField("Top 1 A", "Codigo_Id", "Codigo_Id"))
            .From(New TFrom("Codigo_Area", "A", True))
            .Where(New TField("A", "Emp_Id"), , (New TValue(pEmp_Id)))
            .Where(New TField("A", "Codigo_Id"), , (New TValue(pCodigo_Id)))

            If cmd.Open Then
               If cmd.RowCount > 0 Then
                  _MsgError = "Existe"
                  Return True
               Else
                  Return False
               End If
            End If

            _MsgError = "No se logró insertar el código de área."
            Return True

         End With
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Returns the first Codigo_Id flagged as default for Col.Emp_Id. It returns 0 when there is
   ''' none, when the query fails or on an exception, so callers cannot tell these cases apart.
   ''' </summary>
   Private Function Obtiene_Codigo_Defecto() As Integer
      'Método que me devuelve el código que tiene la bandera en default.
      Try
         Dim cmd As New TQuery(Me._Transaccion.Conexion)
         Dim Retorno As New List(Of TRegCodigoArea)
         With cmd
            .Selected(New TField("Top 1 A", "Codigo_Id", "Codigo_Id"))
            .Selected(New TField("A", "Codigo_Nombre_Pais", "Codigo_Nombre_Pais"))
            .From(New TFrom("Codigo_Area", "A", True))
            .Where(New TField("A", "Emp_Id"), , (New TValue(Me._Cols.Emp_Id)))
            .Where(New TField("A", "Codigo_Defecto"), , (New TValue(1)))

            If cmd.Open Then
               'Datos
               If cmd.RowCount > 0 Then
                  Return cmd.Data.Rows(0).Item("Codigo_Id")
               Else
                  Return 0
               End If
            Else
               Return 0
            End If
         End With
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return 0
      End Try
   End Function
   ''' <summary>
   ''' Returns the Consecutivo of the row with this key, or 0 when the row is not found or an
   ''' exception occurs. The -1 return is reached only when the outer Open fails.
   ''' </summary>
   Private Function Obtiene_Consecutivo(ByVal pEmp_Id As Integer, ByVal pCodigo_Id As Integer) As Integer
      Try
         Dim cmd As New TQuery(Me._Transaccion.Conexion)
         Dim Retorno As New List(Of TRegCodigoArea)
         With cmd
            .Selected(New TField("Top 1 A", "Consecutivo", "Consecutivo"))
            .From(New TFrom("Codigo_Area", "A", True))
            .Where(New TField("A", "Emp_Id"), , (New TValue(pEmp_Id)))
            .Where(New TField("A", "Codigo_Id"), , (New TValue(pCodigo_Id)))

            If cmd.Open Then
               ' Open runs a second time inside the first. Its result decides between the row
               ' value and 0.
               If cmd.Open Then
                  If cmd.RowCount > 0 Then
                     Return cmd.Data.Rows(0).Item("Consecutivo")
                  Else
                     Return 0
                  End If
               Else
                  Return 0
               End If
            End If

            _MsgError = "No se logró insertar el código de área."
            Return -1

         End With
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         _MsgError = ex.Message
         Return 0
      End Try
   End Function

End Class
