' Maps rows of the Tipo_Exoneracion table, keyed by company Emp_Id plus Tipo_Exoneracion_Id, to
' and from the Col record. Insert, Modify and Remove read their keys and values from that record
' and run statements on the base class's transaction connection. ListKey loads one keyed row back
' into the record, while List loads every row of one company into the shared data set. None of the
' methods throws: each failure is logged through MENSAJES, stored in _MsgError and reported as
' False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TExoneracion
  Inherits TManagerTable

  ''' <summary>
  ''' Single record shared by all methods: writes read it, ListKey fills it, and List or an empty
  ''' ListKey resets it through Initialize.
  ''' </summary>
  Private _Cols As New TRegExoneracion
  Public Property Col() As TRegExoneracion
    Get
      Return _Cols
    End Get
    Set(value As TRegExoneracion)
      _Cols = value
    End Set
  End Property

  Public Sub New(pConexion As Acceso_Generico)
    MyBase.New(pConexion)

  End Sub

  ''' <summary>
  ''' Writes both key columns plus name and date; Consecutivo is not set here although both queries
  ''' select it.
  ''' </summary>
  Public Overrides Function Insert() As Boolean
    Try
      Dim Sql As New TInsert(Me._Transaccion.Conexion)
      Sql.Table = "Tipo_Exoneracion"
      Sql.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
      Sql.Into("Tipo_Exoneracion_Id", New TValue(Me._Cols.Tipo_Exoneracion_Id))
      Sql.Into("Tipo_Exoneracion_Nombre", New TValue(Me._Cols.Exoneracion_Nombre))
      Sql.Into("Tipo_Exoneracion_Fec_Actualizacion", New TValue(Me._Cols.Exoneracion_Fec_Actualizacion))
      If Sql.Execute() Then
        Return True
      Else
        MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
        Me._MsgError = Sql.MSG_Error
        Return False
      End If

    Catch ex As Exception
      MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
      Me._MsgError = ex.Message
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Only name and date are updated, and the two key fields serve as the filter, so a row's key
  ''' cannot be changed through this method.
  ''' </summary>
  Public Overrides Function Modify() As Boolean
    Try
      Dim Sql As New TUpdate(Me._Transaccion.Conexion)

      Sql.Table = "Tipo_Exoneracion"


      Sql.SetValue("Tipo_Exoneracion_Nombre", New TValue(Me._Cols.Exoneracion_Nombre))
      Sql.SetValue("Tipo_Exoneracion_Fec_Actualizacion", New TValue(Me._Cols.Exoneracion_Fec_Actualizacion))

      Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
      Sql.Where(New TField("Tipo_Exoneracion_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo_Exoneracion_Id))


      If Sql.Execute() Then
        Return True
      Else
        MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Update")
        Me._MsgError = Sql.MSG_Error
        Return False
      End If

    Catch ex As Exception
      MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
      Me._MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes by the same composite key as Modify, so Emp_Id and Tipo_Exoneracion_Id must be loaded
  ''' in Col before calling.
  ''' </summary>
  Public Overrides Function Remove() As Boolean
    Try
      Dim Sql As New TDelete(Me._Transaccion.Conexion)
      Sql.Table = "Tipo_Exoneracion"


      Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
      Sql.Where(New TField("Tipo_Exoneracion_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo_Exoneracion_Id))
      If Sql.Execute() Then
        Return True
      Else
        MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
        Me._MsgError = Sql.MSG_Error
        Return False
      End If
    Catch ex As Exception
      MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
      Me._MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns False both for no matching row and for a failure; only the no-data case sets _Eof to
  ''' True and clears Col, so callers can check _Eof to tell them apart.
  ''' </summary>
  Public Overrides Function ListKey() As Boolean
    Try
      Dim Sql As New TQuery(Me._Transaccion.Conexion)


      Sql.Selected(New TField("A", "Consecutivo"))
      Sql.Selected(New TField("A", "Emp_Id"))
      Sql.Selected(New TField("A", "Tipo_Exoneracion_Id"))
      Sql.Selected(New TField("A", "Tipo_Exoneracion_Nombre"))
      Sql.Selected(New TField("A", "Tipo_Exoneracion_Fec_Actualizacion"))

      Sql.From(New TFrom("Tipo_Exoneracion", "A", True))

      Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
      Sql.Where(New TField("A", "Tipo_Exoneracion_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo_Exoneracion_Id))
      If Sql.Open Then
        If Sql.RowCount > 0 Then
          Me._Eof = False
          ' Clearing first makes the query result table 0, which Record_Load reads.
          Me.Clear()
          Me._Data.Tables.Add(Sql.Data)
          Me.Record_Load()
          Return True
        Else
          Me._Eof = True
          Me._MsgError = "No hay datos"
          Me._Cols.Initialize()
          Return False
        End If
      Else
        MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
        Me._MsgError = Sql.MSG_Error
        Return False
      End If
    Catch ex As Exception
      MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
      Me._MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Filters by company only, from Param.Empresa rather than Col, and returns True even with zero
  ''' rows, leaving emptiness to _Eof; for example, a company with no types gives True and _Eof
  ''' True.
  ''' </summary>
  Public Overrides Function List(Param As ParamFilter) As Boolean
    Try
      Dim Sql As New TQuery(Me._Transaccion.Conexion)

      Sql.Selected(New TField("A", "Consecutivo"))
      Sql.Selected(New TField("A", "Emp_Id"))
      Sql.Selected(New TField("A", "Tipo_Exoneracion_Id"))
      Sql.Selected(New TField("A", "Tipo_Exoneracion_Nombre"))
      Sql.Selected(New TField("A", "Tipo_Exoneracion_Fec_Actualizacion"))

      Sql.From(New TFrom("Tipo_Exoneracion", "A", True))

      Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
      If Sql.Open() Then
        Me._Eof = (Sql.RowCount <= 0)
        Me.Clear()
        Me._Data.Tables.Add(Sql.Data)
        Me._MsgError = ""
        ' Col is reset so it does not keep a record from an earlier ListKey while the data set now
        ' holds a list.
        Me._Cols.Initialize()
        Return True
      Else
        MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
        Me._MsgError = Sql.MSG_Error
        Return False
      End If
    Catch ex As Exception
      MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
      Me._MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies only the first row of table 0 and skips Consecutivo; a DBNull in any of these columns
  ''' makes CType throw, which ListKey catches and turns into False.
  ''' </summary>
  Protected Overrides Sub Record_Load()
    Me._Cols.Initialize()
    With Me._Data.Tables(0).Rows(0)
      Me._Cols.Emp_Id = CType(.Item("Emp_Id"), Integer)
      Me._Cols.Tipo_Exoneracion_Id = CType(.Item("Tipo_Exoneracion_Id"), String)
      Me._Cols.Exoneracion_Nombre = CType(.Item("Tipo_Exoneracion_Nombre"), String)
      Me._Cols.Exoneracion_Fec_Actualizacion = CType(.Item("Tipo_Exoneracion_Fec_Actualizacion"), Date)
    End With
  End Sub
  Protected Overrides Function GetNext_Identity() As Long
    Return 1

  End Function

End Class
