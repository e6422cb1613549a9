' Manages rows of the INV_Ruta table, keyed by company (Emp_id) and route id, through the
' TManagerTable pattern it inherits. The current record lives in _Cols: Insert, Modify, Remove and
' ListKey take their keys and values from it, and ListKey fills it back from the first result row
' through Record_Load. List and Lista run the same filtered query; List keeps the result table in
' the inherited _Data set, while Lista returns typed records. The database methods catch their own
' errors, log them through Save_Msg, copy the text to _MsgError and return False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports System.Collections.Generic
Imports System.Linq

Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Public Class TRuta
   Inherits TManagerTable





   ''' <summary>
   ''' The current record shared by every database method; the Col property can replace it, so
   ''' callers fill the keys here before calling Insert, Modify, Remove or ListKey.
   ''' </summary>
   Private _Cols As New TRegRuta
   Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
      MyBase.New(pConexion)
   End Sub
   Public Property Col() As WELVAVEX.AccesoTablas.TRegRuta
      Get
         Return Me._Cols
      End Get
      Set(ByVal value As WELVAVEX.AccesoTablas.TRegRuta)
         Me._Cols = value
      End Set
   End Property
   Public Overrides Function Insert() As Boolean
      Try

         ' The new id depends on the current Emp_id, so that must be set first; if that company's
         ' highest Ruta_id is 7, this record gets 8.
         Me._Cols.Ruta_id = GetNext_Identity()


         Dim ins As New TInsert(Me._Transaccion.Conexion)
         ins.Table = "INV_Ruta"
         ins.Into("Emp_id", New TValue(Me._Cols.Emp_id))
         ins.Into("Ruta_id", New TValue(Me._Cols.Ruta_id))
         ins.Into("Ruta_Nombre", New TValue(Me._Cols.Nombre))
         ins.Into("Ruta_Estado", New TValue(Me._Cols.Estado))
         ' The update stamp comes from the local clock through Now, not from the database.
         ins.Into("Ruta_Fec_Actualizacion", New TValue(Now))
         If ins.Execute() Then
            Return True
         Else
            Save_Msg(Me, ins.MSG_Error, "Insert")
            Me._MsgError = ins.MSG_Error
            Return False
         End If
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         Me._MsgError = ex.Message
         Return False
      End Try
   End Function
   Public Overrides Function Modify() As Boolean
      Try

         ' Only the name, state and stamp change; Emp_id and Ruta_id from _Cols serve purely as
         ' the filter selecting the row.
         Dim upd As New TUpdate(Me._Transaccion.Conexion)
         upd.Table = "INV_Ruta"

         upd.SetValue("Ruta_Nombre", New TValue(Me._Cols.Nombre))
         upd.SetValue("Ruta_Estado", New TValue(Me._Cols.Estado))
         upd.SetValue("Ruta_Fec_Actualizacion", New TValue(Now))
         upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
         upd.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Ruta_id))
         If upd.Execute() Then
            Return True
         Else
            Save_Msg(Me, upd.MSG_Error, "Modify")
            Me._MsgError = upd.MSG_Error
            Return False
         End If
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         Me._MsgError = ex.Message
         Return False
      End Try
   End Function
   Public Overrides Function Remove() As Boolean
      Try
         ' Only the two key fields of _Cols matter here; name and state are ignored.
         Dim del As New TDelete(Me._Transaccion.Conexion)
         del.Table = "INV_Ruta"
         del.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
         del.Where(New TField("Ruta_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Ruta_id))
         If del.Execute() Then
            Return True
         Else
            Save_Msg(Me, del.MSG_Error, "Remove")
            Me._MsgError = del.MSG_Error
            Return False
         End If
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         Me._MsgError = ex.Message
         Return False
      End Try
   End Function
   Public Overrides Function ListKey() As Boolean
      Try
         Dim co As New TQuery(Me._Transaccion.Conexion)
         co.Selected(New TField("A", "Emp_id"))
         co.Selected(New TField("A", "Ruta_id"))
         co.Selected(New TField("A", "Ruta_Nombre"))
         co.Selected(New TField("A", "Ruta_Estado"))
         co.From(New TFrom("INV_Ruta", "A", True))
         co.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
         co.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Ruta_id))

         If co.Open Then

            ' A successful query with no rows counts as not found, so callers cannot tell a
            ' missing key from a failure by the result alone, only by _MsgError.
            If co.RowCount > 0 Then
               _Eof = False
               ' Clear runs before the new table is added, so Record_Load reads Tables(0) from
               ' this query rather than an earlier one.
               Clear()
               Me._Data.Tables.Add(co.Data)

               Call Record_Load()

               Return True
            Else
               _Eof = True
               Me._MsgError = "No hay datos"

               ' Resetting _Cols also discards the keys the caller set, so they must be set again
               ' before a retry.
               Me._Cols.Initialize()

               Return False
            End If
         Else
            Save_Msg(Me, co.MSG_Error, "ListKey")
            Me._MsgError = co.MSG_Error
            Return False
         End If
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         Me._MsgError = ex.Message
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Emp_id is always filtered; TipoFiltro adds at most one more condition, and any other value
   ''' lists all routes of that company.
   ''' </summary>
   Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
      Try
         Dim co As New TQuery(Me._Transaccion.Conexion)

         co.Selected(New TField("A", "Ruta_id", "Id"))
         co.Selected(New TField("A", "Ruta_Nombre", "Nombre"))


         co.From(New TFrom("INV_Ruta", "A", True))
         co.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
         If Param.TipoFiltro = TParam.Id Then
            co.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
         ElseIf Param.TipoFiltro = TParam.Nombre Then
            co.Where(New TField("A", "Ruta_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
         ElseIf Param.TipoFiltro = TParam.Estado Then
            co.Where(New TField("A", "Ruta_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
         End If

         If co.Open Then
            ' Unlike ListKey, an empty result still returns True; _Eof is what tells the caller
            ' nothing was found.
            Me._Eof = (co.RowCount <= 0)
            Clear()
            Me._Data.Tables.Add(co.Data)
            Me._MsgError = ""
            ' No row is chosen as current after a listing, so the record is reset instead of
            ' keeping stale values.
            Me._Cols.Initialize()
            Return True
         Else
            Save_Msg(Me, co.MSG_Error, "List")
            Me._MsgError = co.MSG_Error
            Return False
         End If
      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         Me._MsgError = ex.Message
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Runs the same query as List but returns one new record per row, filling only Ruta_id and
   ''' Nombre. It gives an empty list for no rows and Nothing on any failure.
   ''' </summary>
   Public Function Lista(ByVal Param As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegRuta)
      Dim Resultado As List(Of WELVAVEX.AccesoTablas.TRegRuta)
      Try
         Dim co As New TQuery(Me._Transaccion.Conexion)
         Dim List As New List(Of WELVAVEX.AccesoTablas.TRegRuta)

         co.Selected(New TField("A", "Ruta_id", "Id"))
         co.Selected(New TField("A", "Ruta_Nombre", "Nombre"))


         co.From(New TFrom("INV_Ruta", "A", True))
         co.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
         If Param.TipoFiltro = TParam.Id Then
            co.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
         ElseIf Param.TipoFiltro = TParam.Nombre Then
            co.Where(New TField("A", "Ruta_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
         ElseIf Param.TipoFiltro = TParam.Estado Then
            co.Where(New TField("A", "Ruta_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
         End If

         If co.Open Then

            List = co.Data.Rows.Cast(Of Object)() _
            .[Select](Function(A)
                         Dim c As New WELVAVEX.AccesoTablas.TRegRuta
                         ' A row whose value cannot be converted raises an exception, and the
                         ' whole call then returns Nothing instead of a partial list.
                         c.Ruta_id = CType(A("Id"), Integer)
                         c.Nombre = CType(A("Nombre"), String)
                         Return c
                      End Function).ToList()


         Else
            ' Throwing sends a failed query to the same catch block as conversion errors, so both
            ' end in Nothing.
            Throw New Exception(co.MSG_Error)
         End If

         Resultado = List

      Catch ex As Exception
         Save_Msg(Me, ex.Message, ex.Source)
         Me._MsgError = ex.Message
         Resultado = Nothing
      End Try
      Return Resultado
   End Function
   ''' <summary>
   ''' Reads row 0 of the first table without checking, so callers must make sure a row exists, as
   ''' ListKey does through RowCount.
   ''' </summary>
   Protected Overrides Sub Record_Load()
      Me._Cols.Initialize()
      With Me._Data.Tables(0).Rows(0)
         Me._Cols.Emp_id = .Item("Emp_id")
         Me._Cols.Ruta_id = .Item("Ruta_id")
         Me._Cols.Nombre = .Item("Ruta_Nombre")
         Me._Cols.Estado = .Item("Ruta_Estado")
      End With
   End Sub
   Protected Overrides Function GetNext_Identity() As Long
      Dim cons As New TQuery(Me._Transaccion.Conexion)
      ' Takes the highest Ruta_id within the current company only, so ids restart per company.
      cons.Selected(New TMax(New TField("A", "Ruta_id"), "Maximo"))
      cons.From(New TFrom("INV_Ruta", "A", True))
      cons.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
      If cons.Open Then
         ' MAX yields DBNull when the company has no routes yet, so the first id is 1; otherwise a
         ' maximum of 12 gives 13.
         If IsDBNull(cons.Data.Rows(0).Item("Maximo")) Then
            Return 1
         Else
            Return cons.Data.Rows(0).Item("Maximo") + 1
         End If
      Else
         ' A failed query raises its error, which Insert reports instead of trying a key.
         Throw New Exception(cons.MSG_Error)
      End If
   End Function
End Class
