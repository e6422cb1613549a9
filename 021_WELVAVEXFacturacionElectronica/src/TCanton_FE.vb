' Manages rows of the Canton table, keyed by province and canton identifiers, by building insert,
' update, delete and select statements with the query builder types over one shared connection.
' The current record lives in the _Cols register. Callers fill it through Col before calling
' Insert, Modify, Remove or ListKey, and ListKey writes the row it finds back into it through
' Record_Load. List and ListKey replace the tables of the DataSet exposed by Data, while Lista
' returns typed records instead. Each of these data methods catches its errors, keeps the message
' for MSG_Error and reports failure as False or Nothing rather than throwing.
Option Explicit On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' Clase de acceso a datos, que realizará las gestiones de guardar, editar, eliminar y listar los cantones registrados.
''' </summary>
Public Class TCanton_FE
  ''' <summary>
  ''' Current record whose key and description feed Insert, Modify, Remove, ListKey, ExisteId and
  ''' GetNext_Identity, and which ListKey refills.
  ''' </summary>
  Private _Cols As TRegCanton
  ''' <summary>
  ''' Holds the result of List or ListKey; each of them clears the tables before adding its own, so
  ''' Tables(0) is always the latest result.
  ''' </summary>
  Protected _Data As New DataSet
  Protected _Conexion As Acceso_Generico
  ''' <summary>
  ''' Last error text, set back to empty only in the constructor and on a successful List, so after
  ''' other successful calls it can still hold an older message.
  ''' </summary>
  Protected _MsgError As String

  Public Sub New(pConexion As Acceso_Generico)
    _Conexion = pConexion
    _Cols = New TRegCanton
    _MsgError = ""
  End Sub

  Public Property Data() As DataSet
    Get
      Return _Data
    End Get

    Set(ByVal value As DataSet)
      _Data = value
    End Set
  End Property

  Public Function Insert() As Boolean
    'Funcion que inserta un nuevo cantón
    Try
      Dim Ins As New TInsert(_Conexion)
      With Ins
        .Table = "Canton"

        ' The duplicate check runs before any column is added. An existing key pair raises an
        ' exception that the Catch below turns into False, with this text in MSG_Error, and a
        ' failed lookup inside ExisteId takes the same path.
        If ExisteId() Then
          Throw New Exception("El identificador del cantón ya existe.")
        End If

        .Into("IdProvincia", New TValue(_Cols.IdProvincia))
        .Into("IdCanton", New TValue(_Cols.IdCanton))
        .Into("Descripcion", New TValue(_Cols.Descripcion))
        ' The timestamp is passed as a field expression rather than a value, so the database
        ' evaluates GETDATE() when the statement runs.
        .Into("Fec_Actualizacion", New TField("GETDATE()"))

        If .Execute() Then
          Return True
        Else
          Save_Msg(Me, .MSG_Error, "Insert")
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
  ''' Only Descripcion and the timestamp change, and the key columns serve only as the filter. A
  ''' failed Execute is turned into an exception so that the one Catch block does the logging.
  ''' </summary>
  Public Function Modify() As Boolean
    Try
      Dim Upd As New TUpdate(_Conexion)
      With Upd
        .Table = "Canton"
        .SetValue("Descripcion", New TValue(_Cols.Descripcion))
        .SetValue("Fec_Actualizacion", New TField("GETDATE()"))
        ' The row is matched on both IdProvincia and IdCanton taken from _Cols.
        .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
        .Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))

        If .Execute Then
          Return True
        Else
          Throw New Exception(.MSG_Error)
        End If
      End With
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Uses the same two-column key filter as Modify, so _Cols must hold the key of the row to
  ''' delete.
  ''' </summary>
  Public Function Remove() As Boolean
    Try
      Dim Del As New TDelete(_Conexion)
      With Del
        .Table = "Canton"
        .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
        .Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))

        If .Execute Then
          Return True
        Else
          Throw New Exception(.MSG_Error)
        End If
      End With
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' If the key matches a row, the result replaces Data and the row is copied into _Cols. If
  ''' nothing matches, it sets "No hay datos", resets _Cols without logging anything and returns
  ''' False.
  ''' </summary>
  Public Function ListKey() As Boolean
    'Funcion para traer los datos de cantón a evaluar con registros similares
    Try
      Dim Qry As New TQuery(_Conexion)
      With Qry
        .Selected(New TField("A", "IdProvincia", "IdProvincia"))
        .Selected(New TField("A", "IdCanton", "IdCanton"))
        .Selected(New TField("A", "Descripcion", "Descripcion"))
        .From(New TFrom("Canton", "A", True))
        .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
        .Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))

        If .Open Then
          If .RowCount > 0 Then
            ' Record_Load reads Tables(0), so the old tables are removed first to make the new one
            ' sit at index 0.
            _Data.Tables.Clear()
            _Data.Tables.Add(.Data)
            Record_Load()
            Return True
          Else
            _MsgError = "No hay datos"
            _Cols.Initialize()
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
  ''' The province filter is always applied. Nombre adds a Parecido match on Descripcion, Codigo
  ''' adds an exact IdCanton match, and any other filter type lists the whole province. IdCanton is
  ''' returned under the alias Id.
  ''' </summary>
  Public Function List(Param As ParamFilter) As Boolean
    'Funcion para listar los registros
    Try
      Dim Qry As New TQuery(_Conexion)
      With Qry
        .Selected(New TField("A", "IdCanton", "Id"))
        .Selected(New TField("A", "Descripcion", "Descripcion"))

        .From(New TFrom("Canton", "A", True))

        .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(Param.IdProvincia))
        If Param.TipoFiltro = TParam.Nombre Then
          .Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
        ElseIf Param.TipoFiltro = TParam.Codigo Then
          .Where(New TField("A", "IdCanton"), OperadoresFiltros.Igual, New TValue(Param.IdCanton))
        End If

        .OrdenBy(New TField("A", "IdCanton"), TipoOrden.Ascendente)
        If .Open Then
          _Data.Tables.Clear()
          _Data.Tables.Add(.Data)
          _MsgError = ""
          ' A list selects no single record, so the register is reset.
          _Cols.Initialize()
          Return True
        Else
          Save_Msg(Me, .MSG_Error, "List")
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
  ''' Unlike List, the province comes from Param.Nivel1 and the code from Param.Id. It returns
  ''' Nothing on failure and an empty list when no rows match.
  ''' </summary>
  Public Function Lista(Param As ParamFilter) As List(Of TRegCanton)
    'Funcion para listar los registros
    Try
      Dim qr As New TQuery(_Conexion)
      With qr
        .Selected(New TField("A", "IdProvincia"))
        .Selected(New TField("A", "IdCanton", "Id"))
        .Selected(New TField("A", "Descripcion", "Descripcion"))

        If Param.TipoFiltro = TParam.Nombre Then
          .Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
        ElseIf Param.TipoFiltro = TParam.Codigo Then
          .Where(New TField("A", "IdCanton"), OperadoresFiltros.Igual, New TValue(Param.Id))
        End If
        .Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TConjunto(Param.Nivel1))
        .From(New TFrom("Canton", "A", True))

        ' Sorting on IdCanton converted to smallint orders ids numerically, so for example 2 comes
        ' before 10.
        .OrdenBy(New TField("convert(smallint, IdCanton)"), TipoOrden.Ascendente)
        If .Open() Then
          ' A NULL in any of these columns makes the CInt or CStr conversion throw, and the Catch
          ' below then returns Nothing.
          Return (From p In .Data.Rows
                  Select New TRegCanton With {
            .IdCanton = CInt(p("Id")),
            .Descripcion = CStr(p("Descripcion")),
            .IdProvincia = CInt(p("IdProvincia"))
          }).ToList()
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
  ''' Precondition: Tables(0) holds at least one row. ListKey calls this only after it has checked
  ''' RowCount &gt; 0.
  ''' </summary>
  Protected Sub Record_Load()
    'Rutina que inicializa las columnas y carga los datos del cantón
    _Cols.Initialize()
    With _Data.Tables(0).Rows(0)      'Primero se carga la fila de datos
      _Cols.IdProvincia = CInt(.Item("IdProvincia"))
      _Cols.IdCanton = CInt(.Item("IdCanton"))
      _Cols.Descripcion = CStr(.Item("Descripcion"))
    End With
  End Sub

  ''' <summary>
  ''' Returns the highest numeric IdCanton in the province plus one; for example, cantons 1, 2 and 7
  ''' give 8. It returns 1 when MAX comes back NULL because the province has no cantons, and also
  ''' when the query fails.
  ''' </summary>
  Protected Function GetNext_Identity() As Long
    Dim Qry As New TQuery(_Conexion)
    With Qry
      .Selected(New TMax(New TField("CONVERT(SMALLINT, A.IdCanton)"), "Maximo"))
      .Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
      .From(New TFrom("Canton", "A", True))

      If .Open Then
        If IsDBNull(.Data.Rows(0)("Maximo")) Then
          Return 1
        Else
          Return CLng(.Data.Rows(0)("Maximo") + 1)
        End If
      Else
        Return 1
      End If
    End With
  End Function

  ''' <summary>
  ''' True when a row with the same IdCanton and IdProvincia as _Cols already exists.
  ''' </summary>
  Private Function ExisteId() As Boolean
    'Funcion que verifica si el identificador del cantón ya existe
    Try
      Dim Qry As New TQuery(_Conexion)
      With Qry
        .From(New TFrom("Canton", "A", True))
        .Selected(New TField("A", "IdCanton", "Id"))

        .Where(New TField("A", "IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))
        .Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))

        If .Open() Then
          Return (Qry.RowCount > 0)
        Else
          Throw New Exception(.MSG_Error)
        End If
      End With
    Catch ex As Exception
      ' When the lookup fails the error is thrown to Insert, which logs it and returns False.
      _MsgError = ex.Message
      Throw
    End Try
  End Function

  ''' <summary>
  ''' The getter hands out the live register, so edits made through it feed the next operation. The
  ''' setter replaces the register outright.
  ''' </summary>
  Public Property Col() As TRegCanton
    Get
      Return _Cols
    End Get
    Set(value As TRegCanton)
      _Cols = value
    End Set
  End Property

  Public ReadOnly Property MSG_Error As String
    Get
      Return _MsgError
    End Get
  End Property
End Class
