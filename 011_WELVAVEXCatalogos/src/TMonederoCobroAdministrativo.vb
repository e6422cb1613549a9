' Maps the Monedero_Cobro_Administrativo table of administrative fees onto the TManagerTable
' pattern. The _Cols record carries the current row: Insert, Modify and Remove build their
' commands from it, keyed by Emp_Id plus Cobro_Id, and ListKey refills it through Record_Load.
' List loads the inherited data set for browsing, while Lista returns typed records instead.
' Aplicar_Cobros_Administrativos charges one fee to the cards with a positive balance. It stages
' the amounts in a work table, then writes movements, a log header and log details, and stamps the
' fee's last run date inside one transaction. The public data methods catch errors, log them
' through MENSAJES.Save_Msg, keep the text in _MsgError, and return False (Nothing for Lista).
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


''' <summary>
'''tabla: Monedero_Cobro_Administrativo.
''' </summary>
Public Class TMonederoCobroAdministrativo
Inherits TManagerTable

   ''' <summary>
   ''' Working record shared by every method here. Callers set Emp_id and Cobro_Id before Modify,
   ''' Remove or ListKey; ListKey, List and Record_Load overwrite or reset it.
   ''' </summary>
   Private _Cols As New TRegMonederoCobroAdministrativo
   Public Sub New(ByVal pConexion As Acceso_Generico)
       MyBase.New(pConexion)

   End Sub

   ''' <summary>
   ''' Setting Col replaces the whole record object, so later Insert, Modify, Remove and ListKey
   ''' calls read the new instance.
   ''' </summary>
   Public Property Col() As TRegMonederoCobroAdministrativo
       Get
           Return _Cols
       End Get
       Set(ByVal value As TRegMonederoCobroAdministrativo)
           _Cols = value
       End Set
   End Property

   ''' <summary>
   ''' Cobro_Id is always taken from GetNext_Identity, so any caller value is overwritten. Emp_id
   ''' must be set first because the numbering is counted per company.
   ''' </summary>
   Public Overrides Function Insert() As Boolean
       Try
           Dim IComando As New TInsert(_Transaccion.Conexion)

           ' The id is stored in _Cols before the insert runs, so it stays there even if Execute
           ' then fails. A failed MAX query throws here, and the Catch below turns that into
           ' False.
           _Cols.Cobro_Id = CInt(GetNext_Identity)

           With IComando
               .Table = "Monedero_Cobro_Administrativo"

               .Into("Emp_Id", New TValue(_Cols.Emp_id))
               .Into("Cobro_Id", New TValue(_Cols.Cobro_Id))
               .Into("Cobro_Nombre", New TValue(_Cols.Cobro_Nombre))
               .Into("Cobro_Monto", New TValue(_Cols.Cobro_Monto))
               .Into("Cobro_Periodicidad", New TValue(_Cols.Cobro_Periodicidad))
               .Into("Cobro_Activo", New TValue(_Cols.Cobro_Activo))
               ' Only Insert writes this date from Fec_Ejecucion. Modify leaves it alone, and
               ' Aplicar_Cobros_Administrativos later sets it when the fee is charged.
               .Into("Cobro_Fecha_Ult_Ejecucion", New TValue(_Cols.Fec_Ejecucion))

               If .Execute Then
                   Return True
               Else
                   MENSAJES.Save_Msg(Me, .MSG_Error, "Insert")
                   _MsgError = .MSG_Error
                   Return False
               End If

           End With

       Catch ex As Exception
           MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
           _MsgError = ex.Message
           Return False
       End Try

   End Function

   ''' <summary>
   ''' Updates only name, amount, periodicity and active flag. The two key columns pick the row, and
   ''' the last-run date is left untouched.
   ''' </summary>
   Public Overrides Function Modify() As Boolean

       Try
           Dim UComando As New TUpdate(_Transaccion.Conexion)

           With UComando
               .Table = "Monedero_Cobro_Administrativo"

               .SetValue("Cobro_Nombre", New TValue(_Cols.Cobro_Nombre))
               .SetValue("Cobro_Monto", New TValue(_Cols.Cobro_Monto))
               .SetValue("Cobro_Periodicidad", New TValue(_Cols.Cobro_Periodicidad))
               .SetValue("Cobro_Activo", New TValue(_Cols.Cobro_Activo))

               .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
               .Where(New TField("Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cobro_Id))


               If .Execute Then
                   Return True
               Else
                   MENSAJES.Save_Msg(Me, .MSG_Error, "Modify")
                   _MsgError = .MSG_Error
                   Return False
               End If
           End With

       Catch ex As Exception
           MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
           _MsgError = ex.Message
           Return False
       End Try

   End Function

   ''' <summary>
   ''' Deletes the single fee identified by both key columns taken from _Cols.
   ''' </summary>
   Public Overrides Function Remove() As Boolean
       Try
           Dim DComando As New TDelete(_Transaccion.Conexion)

           With DComando
               .Table = "Monedero_Cobro_Administrativo"

               .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
               .Where(New TField("Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cobro_Id))

               If .Execute Then
                   Return True
               Else
                   MENSAJES.Save_Msg(Me, .MSG_Error, "Remove")
                   _MsgError = .MSG_Error
                   Return False
               End If

           End With

       Catch ex As Exception
           MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
           _MsgError = ex.Message
           Return False
       End Try

   End Function

   ''' <summary>
   ''' Reads one fee by Emp_Id and Cobro_Id. A hit fills _Cols and returns True. No rows sets _Eof,
   ''' stores "No hay datos", resets _Cols and returns False. A query error returns False with the
   ''' query's message.
   ''' </summary>
   Public Overrides Function ListKey() As Boolean
       Try

           Dim QComando As New TQuery(_Transaccion.Conexion)

           With QComando

               .Selected(New TField("A", "Emp_Id"))
               .Selected(New TField("A", "Cobro_Id"))
               .Selected(New TField("A", "Cobro_Nombre"))
               .Selected(New TField("A", "Cobro_Monto"))
               .Selected(New TField("A", "Cobro_Periodicidad"))
               .Selected(New TField("A", "Cobro_Activo"))
               .Selected(New TField("A", "Cobro_Fecha_Ult_Ejecucion"))
               .From(New TFrom("Monedero_Cobro_Administrativo", "A", True))

               .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
               .Where(New TField("Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cobro_Id))

               If .Open Then
                   If .RowCount > 0 Then
                       _Eof = False
                       ' Clear runs before the result table is added, and Record_Load reads
                       ' Tables(0).Rows(0), so the order of these three calls matters.
                       Clear()
                       _Data.Tables.Add(.Data)
                       Record_Load()
                       Return True
                   Else
                       _Eof = True
                       _MsgError = "No hay datos"
                       _Cols.Initialize()
                       Return False
                   End If
               Else
                   MENSAJES.Save_Msg(Me, .MSG_Error, "ListKey")
                   _MsgError = .MSG_Error
                   Return False
               End If

           End With
       Catch ex As Exception
           MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
           _MsgError = ex.Message
           Return False
       End Try
   End Function

   ''' <summary>
   ''' Browsing query that returns only Id, Nombre and the last-run date. It always filters by
   ''' Param.Empresa, then by a name match or an exact id depending on TipoFiltro. Any other filter
   ''' type lists every fee of the company, ordered by name.
   ''' </summary>
   Public Overrides Function List(ByVal Param As ParamFilter) As Boolean


       Try
           Dim QComando As New TQuery(_Transaccion.Conexion)

           With QComando

               .Selected(New TField("A", "Cobro_Id", "Id"))
               .Selected(New TField("A", "Cobro_Nombre", "Nombre"))
               .Selected(New TField("A", "Cobro_Fecha_Ult_Ejecucion", "Cobro_Fecha_Ult_Ejecucion"))

               .From(New TFrom("Monedero_Cobro_Administrativo", "A", True))


               .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

               If Param.TipoFiltro = TParam.Nombre Then

                   .Where(New TField("Cobro_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

               ElseIf Param.TipoFiltro = TParam.Codigo Then

                   .Where(New TField("Cobro_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

               End If

               .OrdenBy("A", "Cobro_Nombre", TipoOrden.Ascendente)


               If .Open Then
                   ' Unlike ListKey, an empty result still returns True; callers detect it through
                   ' _Eof, and _Cols is reset either way.
                   _Eof = .RowCount <= 0
                   Clear()
                   _Data.Tables.Add(.Data)
                   _MsgError = ""
                   _Cols.Initialize()
                   Return True
               Else
                   MENSAJES.Save_Msg(Me, .MSG_Error, "List")
                   _MsgError = .MSG_Error
                   Return False
               End If

           End With
       Catch ex As Exception
           MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
           _MsgError = ex.Message
           Return False
       End Try

   End Function

   ''' <summary>
   ''' Same filters and order as List, but it returns typed records. An empty list means no match,
   ''' while Nothing means the query or the row mapping failed.
   ''' </summary>
   Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegMonederoCobroAdministrativo)

       Try
           Dim QComando As New TQuery(_Transaccion.Conexion)
           Dim Resultado As New List(Of TRegMonederoCobroAdministrativo)
           With QComando

               .Selected(New TField("A", "Cobro_Id", "Id"))
               .Selected(New TField("A", "Emp_Id", "Emp_Id"))
               .Selected(New TField("A", "Cobro_Nombre", "Nombre"))
               .Selected(New TField("A", "Cobro_Monto", "Monto"))
               .Selected(New TField("A", "Cobro_Periodicidad", "Cobro_Periodicidad"))
               .Selected(New TField("A", "Cobro_Activo", "Estado"))
               .Selected(New TField("A", "Cobro_Fecha_Ult_Ejecucion", "Fecha"))
               .From(New TFrom("Monedero_Cobro_Administrativo", "A", True))


               .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

               If Param.TipoFiltro = TParam.Nombre Then

                   .Where(New TField("Cobro_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

               ElseIf Param.TipoFiltro = TParam.Codigo Then

                   .Where(New TField("Cobro_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

               End If

               .OrdenBy("A", "Cobro_Nombre", TipoOrden.Ascendente)

               If .Open Then
                   ' The column names read here are the aliases given in Selected above, so
                   ' renaming an alias requires changing both places.
                   Resultado = (From A In .Data.Rows Select New TRegMonederoCobroAdministrativo() With {
                                            .Cobro_Id = A("Id"),
                                            .Emp_id = A("Emp_Id"),
                                            .Cobro_Nombre = A("Nombre"),
                                            .Cobro_Monto = A("Monto"),
                                            .Cobro_Periodicidad = A("Cobro_Periodicidad"),
                                            .Cobro_Activo = A("Estado"),
                                            .Fec_Ejecucion = A("Fecha")
                                        }).ToList
               Else
                   ' Throwing inside the Try sends the error through the Catch below, which logs
                   ' it and returns Nothing.
                   Throw New Exception(.MSG_Error)
               End If
               Return Resultado
           End With
       Catch ex As Exception
           MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
           _MsgError = ex.Message
           Return Nothing
       End Try

   End Function

   ''' <summary>
   ''' Charges fee pCobroId of company pEmpresa_Id in five steps. It stages the per-card amounts,
   ''' opens the transaction, inserts movements, inserts a log header with the next Bitacora_Id,
   ''' inserts one log detail per staged card, and updates the fee's last-run date. It then commits.
   ''' On success it returns True, and the new log id is left in Col.Cobro_Id.
   ''' </summary>
   Public Function Aplicar_Cobros_Administrativos(ByVal pCobroId As Integer, ByVal pEmpresa_Id As Integer, pComentario As String, pUsuarioId As Integer) As Boolean

       Dim Activa_Transaccion As Boolean = False

       Dim Cadena As String = System.Guid.NewGuid.ToString
       ' The work table name uses the first eight GUID characters, the hex digits before the first
       ' hyphen. A GUID starting "3f2a9c10-" gives tarjetas_random_3f2a9c10, so separate runs
       ' stage into separate tables.
       Dim TablaTempMon As String = "tarjetas_random_" + Mid(Cadena, 1, 8)
       Dim Bitacora_Id As Integer = 0

       Try

           ' The work table is created on its own short-lived connection as a regular table, not a
           ' # temporary one. That keeps it visible to _Transaccion's connection, and it must be
           ' dropped explicitly on both exit paths.
           Using conexion As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
               Try
                   Dim cmdTemp As New SqlClient.SqlCommand("Create Table " + TablaTempMon + " (Emp_Id SmallInt, Monedero_Id SmallInt, MonederoTarj_Id Varchar(30), MonederoTarj_Saldo Money,Cobro_Monto Money, Cobro_Monto_Aplicar Money ) " +
                                                           "Create NonClustered Index IX_" + TablaTempMon + " On " + TablaTempMon + " (Emp_Id, Monedero_Id, MonederoTarj_Id)", conexion)
                   cmdTemp.Connection.Open()
                   cmdTemp.ExecuteNonQuery()
               Catch ex As Exception
                   Throw New Exception("Error al crear la tabla física-temporal: " + ex.Message)
               End Try
           End Using

           ' Cards (A) are joined to the fee detail (B) by company and wallet, then to the fee
           ' header (C). Only cards whose Monedero_Id appears in the fee's detail are staged.
           Dim ObjJoin1 As New TJoin(TTipoJoin.Inner, "Monedero_Cobro_Administrativo_Detalle", "B", True)
           With ObjJoin1
               .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
               .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TField("B", "Monedero_Id"))
           End With
           Dim ObjJoin2 As New TJoin(TTipoJoin.Inner, "Monedero_Cobro_Administrativo", "C", True)
           With ObjJoin2
               .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
               .Where(New TField("B", "Cobro_Id"), OperadoresFiltros.Igual, New TField("C", "Cobro_Id"))
           End With

           ' This INSERT ... SELECT runs before the transaction begins, so a later rollback does
           ' not undo it; the drop in the Catch removes it instead.
           Dim IComando As New TInsert(_Transaccion.Conexion)
           With IComando
               .Table = TablaTempMon
               .Into("Emp_Id", New TField("A", "Emp_Id"))
               .Into("Monedero_id", New TField("A", "Monedero_Id"))
               .Into("MonederoTarj_Id", New TField("A", "MonederoTarj_Id"))
               .Into("MonederoTarj_Saldo", New TField("A", "MonederoTarj_Saldo"))
               .Into("Cobro_Monto", New TField("C", "Cobro_Monto"))
               ' The applied amount is the fee capped at the card balance. A balance of 30 with a
               ' fee of 50 gives 30, and a balance of 80 gives 50. Negative balances give 0,
               ' though the filter below already excludes balances of zero or less.
               .Into("Cobro_Monto_Aplicar", New TField("", "case when A.MonederoTarj_Saldo<0 then 0 when A.MonederoTarj_Saldo<Cobro_Monto then MonederoTarj_Saldo else c.Cobro_Monto end"))

               .From(New TFrom("Monedero_Tarjetas", "A", True))
               .From(ObjJoin1)
               .From(ObjJoin2)

               .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa_Id))
               .Where(New TField("B", "Cobro_Id"), OperadoresFiltros.Igual, New TValue(pCobroId))
               .Where(New TField("A", "MonederoTarj_Saldo"), OperadoresFiltros.Mayor, New TValue(0))

               If Not .Execute Then
                   Throw New Exception(.MSG_Error)
               End If

           End With

           ' Everything from here to Commit is atomic; Activa_Transaccion tells the Catch whether
           ' a rollback is needed.
           _Transaccion.BeginTransaction()
           Activa_Transaccion = True

           With IComando

               ' IComando is reused, so Clear must drop the previous table, columns, sources and
               ' filters before each new insert is built.
               .Clear()
               ' Writes one movement per staged card with a positive amount. The applied amount
               ' goes into Mov_Cancela, the fee id into Factura_Id and origin "ADM", with zero for
               ' branch, document type and cash register.
               .Table = "Monedero_Tarjetas_Mov"
               .Into("Emp_Id", New TField("A", "Emp_Id"))
               .Into("MonederoTarj_Id", New TField("A", "MonederoTarj_id"))
               .Into("Suc_Id", New TValue(0))
               .Into("TipoDoc_Id", New TValue(0))
               .Into("Caja_Id", New TValue(0))
               .Into("Factura_Id", New TValue(pCobroId))
               .Into("Factura_Fecha", New TField("", "getdate()"))
               .Into("Mov_Acumula", New TValue(0))
               .Into("Mov_Cancela", New TField("A", "Cobro_Monto_Aplicar"))
               .Into("Mov_origen", New TValue("ADM"))
               .Into("Usuario_id", New TValue(pUsuarioId))
               .Into("Monedero_Id", New TField("A", "Monedero_id"))

               .From(New TFrom(TablaTempMon, "A", True))
               .Where(New TField("A", "Cobro_Monto_Aplicar"), OperadoresFiltros.Mayor, New TValue(0))


               If Not .Execute Then
                   Throw New Exception(.MSG_Error)
               End If
           End With

           ' The next log number is the company's current maximum plus one, so a maximum of 14
           ' gives 15.
           Dim QComando As New TQuery(_Transaccion.Conexion)
           With QComando
               .Selected(New TMax(New TField("A", "Bitacora_Id"), "Maximo"))
               .From(New TFrom("Monedero_Tarjetas_Bitacora_Administrativo", "A", True))
               .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa_Id))

               If .Open Then
                   If IsDBNull(.Data.Rows(0)("Maximo")) Then
                       ' Bitacora_Id starts at 0, so a company with no log rows gets id 1 here.
                       Bitacora_Id = Bitacora_Id + 1
                   Else
                       Bitacora_Id = .Data.Rows(0)("Maximo") + 1
                   End If
               Else
                   Throw New Exception(.MSG_Error)
               End If
           End With

           ' An aggregate with no GROUP BY yields exactly one row, even when the work table is
           ' empty, in which case the SUM is NULL. Each run therefore writes one header row
           ' holding the total applied.
           With IComando

               .Clear()
               .Table = "Monedero_Tarjetas_Bitacora_Administrativo"
               .Into("Emp_id", New TValue(pEmpresa_Id))
               .Into("Bitacora_id", New TValue(Bitacora_Id))
               .Into("Cobro_id", New TValue(pCobroId))
               .Into("Bitacora_cobro_Total", New TField("", "sum(Cobro_Monto_Aplicar)"))
               .Into("Usuario_id", New TValue(pUsuarioId))
               .Into("Bitacora_Fecha_Ejecucion", New TField("", "getdate()"))
               .Into("Bitacora_Comentario", New TValue(pComentario))
               .From(New TFrom(TablaTempMon, "A", True))

               If Not .Execute Then
                   Throw New Exception(.MSG_Error)
               End If
           End With

           ' Every staged row carries the same Emp_Id, so the numbering of Detalle_id from 1
           ' upward follows no particular card order.
           With IComando

               .Clear()
               .Table = "Monedero_Tarjetas_Bitacora_Administrativo_Detalle"
               .Into("Emp_id", New TField("A", "Emp_id"))
               .Into("Bitacora_id", New TValue(Bitacora_Id))
               .Into("Detalle_id", New TField("", "row_number()over(order by emp_id)"))
               .Into("MonederoTarj_Id", New TField("A", "MonederoTarj_Id"))
               .Into("Monedero_Id", New TField("A", "Monedero_Id"))
               .Into("MonederoTarj_Saldo", New TField("A", "MonederoTarj_Saldo"))
               .Into("Cobro_Monto", New TField("A", "Cobro_Monto"))
               .Into("Cobro_Monto_Aplicado", New TField("A", "Cobro_Monto_Aplicar"))
               .From(New TFrom(TablaTempMon, "A", True))

               If Not .Execute Then
                   Throw New Exception(.MSG_Error)
               End If
           End With

           ' The last-run date comes from the client clock (Now), while the movements and log rows
           ' use the server's getdate().
           Dim UComando As New TUpdate(_Transaccion.Conexion)
           With UComando

               .Table = "Monedero_Cobro_Administrativo"
               .SetValue("Cobro_Fecha_Ult_Ejecucion", New TValue(Now))

               .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa_Id))
               .Where(New TField("Cobro_Id"), OperadoresFiltros.Igual, New TValue(pCobroId))

               If Not .Execute Then
                   Throw New Exception(.MSG_Error)
               End If

           End With

           _Transaccion.Commit()
           Activa_Transaccion = False
           ' After commit, Col.Cobro_Id holds the new log id rather than the fee id, and callers
           ' read it from there.
           _Cols.Cobro_Id = Bitacora_Id

           ' The drop runs only after commit, and its failure is only logged, so the method still
           ' returns True.
           Try
               Using conexion As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                   Dim cmdTemp As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" + TablaTempMon + "') Begin Drop Table " + TablaTempMon + " End", conexion)
                   cmdTemp.Connection.Open()
                   cmdTemp.ExecuteNonQuery()
               End Using
           Catch exDrop As Exception
               MENSAJES.Save_Msg(Me, exDrop.Message, "Aplicar_Cobros_Administrativos")
           End Try

           Return True

       Catch ex As Exception

           ' Cleanup runs first. A failed drop is logged separately and does not replace the
           ' original error, which is logged and returned below.
           Try
               Using conexion As New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
                   Dim cmdTemp As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" + TablaTempMon + "') Begin Drop Table " + TablaTempMon + " End", conexion)
                   cmdTemp.Connection.Open()
                   cmdTemp.ExecuteNonQuery()
               End Using
           Catch exDrop As Exception
               MENSAJES.Save_Msg(Me, exDrop.Message, "Aplicar_Cobros_Administrativos")
           End Try

           ' RollBack is called only when BeginTransaction was reached; failures while creating or
           ' filling the work table skip it.
           If Activa_Transaccion Then
               _Transaccion.RollBack()
           End If

           MENSAJES.Save_Msg(Me, ex.Message, "Aplicar_Cobros_Administrativos")
           _MsgError = ex.Message
           Return False
       End Try
   End Function

   ''' <summary>
   ''' Copies the first row of Tables(0) into _Cols. Only Cobro_Nombre is guarded against DBNull,
   ''' becoming "" when null; the other columns are converted directly.
   ''' </summary>
   Protected Overrides Sub Record_Load()
       _Cols.Initialize()
       With _Data.Tables(0).Rows(0)
           _Cols.Emp_id = CInt(.Item("Emp_Id"))
           _Cols.Cobro_Id = CInt(.Item("Cobro_Id"))
           _Cols.Cobro_Nombre = IIf(Not IsDBNull(.Item("Cobro_Nombre")), .Item("Cobro_Nombre"), "")
           _Cols.Cobro_Monto = CDbl(.Item("Cobro_Monto"))
           _Cols.Cobro_Activo = CBool(.Item("Cobro_Activo"))
           _Cols.Cobro_Periodicidad = CInt(.Item("Cobro_Periodicidad"))
           _Cols.Fec_Ejecucion = CDate(.Item("Cobro_Fecha_Ult_Ejecucion"))
       End With
   End Sub

   ''' <summary>
   ''' Returns 1 when the company has no fees yet; a failed query throws its error.
   ''' </summary>
   Protected Overrides Function GetNext_Identity() As Long

       ' The maximum is taken only over rows of _Cols.Emp_id, so Cobro_Id numbering is separate
       ' per company. A company whose highest id is 7 gets 8 next.
       Dim QComando As New TQuery(_Transaccion.Conexion)

       With QComando
           .Selected(New TMax(New TField("A", "Cobro_Id"), "Maximo"))
           .From(New TFrom("Monedero_Cobro_Administrativo", "A", True))
           .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))


           If .Open Then
               If IsDBNull(.Data.Rows(0)("Maximo")) Then
                   Return 1
               Else
                   Return .Data.Rows(0)("Maximo") + 1
               End If
           Else
               Throw New Exception(.MSG_Error)
           End If

       End With
   End Function

End Class
