' Reads and writes attribute records in the Atributo table through the data-access query builders,
' with the current record held in the TRegAtributo exposed as Col. Insert, Modify, Remove, ListKey
' and ExisteAtributoAsociadoArticulo take their key and values from Col, so callers fill Col,
' including its Id, before calling them. ListKey puts one row into the inherited _Data set and
' copies it back into Col through Record_Load. List leaves a filtered result set in _Data, and
' Lista returns the same query as a list of records. Failures put their message in _MsgError and
' make the method return False or Nothing, and every method except Lista also logs them through
' Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TAtributo
  Inherits TManagerTable

  ''' <summary>
  ''' Current record, used both as the input for writes and as the output of ListKey and of the Id
  ''' read back by Insert.
  ''' </summary>
  Private _Cols As TRegAtributo = New TRegAtributo


  Public Sub New(ByVal pConexion As Acceso_Generico)
    MyBase.New(pConexion)
  End Sub

  Public Property Col As TRegAtributo
    Get
      Return _Cols
    End Get
    Set(ByVal value As TRegAtributo)
      _Cols = value
    End Set
  End Property


  ''' <summary>
  ''' Sends Emp_Id, Nombre, Tipo and Tipo_Orden from Col, plus the current time as
  ''' Fec_Actualizacion. Atributo_Id is not sent; the database generates it, and it is read back
  ''' below.
  ''' </summary>
  Public Overrides Function Insert() As Boolean
    Try
      Dim oInsert As New TInsert(_Transaccion.Conexion)

      oInsert.Table = "Atributo"
      oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
      oInsert.Into("Nombre", New TValue(_Cols.Nombre))
      oInsert.Into("Tipo", New TValue(_Cols.Tipo))
      oInsert.Into("Tipo_Orden", New TValue(_Cols.Tipo_Orden))
      oInsert.Into("Fec_Actualizacion", New TValue(Now))

      ' After a successful insert, the new key is read back with @@IDENTITY on this connection and
      ' stored in Col.Id. If that read fails, Insert still returns True and Col.Id keeps its old
      ' value.
      If oInsert.Execute() Then
        Dim Id As New TQuery(_Transaccion.Conexion)

        Id.Selected(New TField("@@IDENTITY"))

        If Id.Open Then
          ' The @@IDENTITY query returns a single column, so Rows(0).Item(0) is the new key.
          _Cols.Id = Id.Data.Rows(0).Item(0)
        End If

        Return True
      Else
        Save_Msg(Me, oInsert.MSG_Error, "Insert")
        _MsgError = oInsert.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Updates only the row whose Atributo_Id equals Col.Id. Emp_Id is not part of the update, so it
  ''' never changes an attribute's company, and Fec_Actualizacion is refreshed to the current time.
  ''' </summary>
  Public Overrides Function Modify() As Boolean
    Try
      Dim Update As New TUpdate(_Transaccion.Conexion)

      Update.Table = "Atributo"
      Update.SetValue("Nombre", New TValue(_Cols.Nombre))
      Update.SetValue("Tipo", New TValue(_Cols.Tipo))
      Update.SetValue("Tipo_Orden", New TValue(_Cols.Tipo_Orden))
      Update.SetValue("Fec_Actualizacion", New TValue(Now))
      Update.Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

      If Update.Execute Then
        Return True
      Else
        Save_Msg(Me, Update.MSG_Error, "Modify")
        _MsgError = Update.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes the detail rows in Atributo_Detalle before the Atributo row itself. If the first
  ''' delete fails, the attribute row is not touched.
  ''' </summary>
  Public Overrides Function Remove() As Boolean
    Try
      Dim Delete As New TDelete(_Transaccion.Conexion)

      Delete.Table = "Atributo_Detalle"
      Delete.Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

      If Delete.Execute Then

        ' The builder is cleared before it is reused for the second table so the earlier table and
        ' condition do not carry over.
        Delete.Clear()
        Delete.Table = "Atributo"
        Delete.Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

        If Delete.Execute Then
          Return True
        Else
          Save_Msg(Me, Delete.MSG_Error, "Remove")
          _MsgError = Delete.MSG_Error
          Return False
        End If
      Else
        Save_Msg(Me, Delete.MSG_Error, "Remove")
        _MsgError = Delete.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Selects exactly the columns that Record_Load reads, filtered by Col.Id. When there is no
  ''' match, Eof is set, Col is reset and False is returned with "No hay datos".
  ''' </summary>
  Public Overrides Function ListKey() As Boolean
    Try
      Dim ListK As New TQuery(_Transaccion.Conexion)

      ListK.Selected(New TField("A", "Atributo_Id"))
      ListK.Selected(New TField("A", "Emp_Id"))
      ListK.Selected(New TField("A", "Nombre"))
      ListK.Selected(New TField("A", "Tipo"))
      ListK.Selected(New TField("A", "Tipo_Orden"))
      ListK.From(New TFrom("Atributo", "A", True))
      ListK.Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

      If ListK.Open Then
        If ListK.RowCount > 0 Then
          _Eof = False
          ' Clearing first makes this result Tables(0), which is the table Record_Load reads from.
          Clear()
          _Data.Tables.Add(ListK.Data)
          Record_Load()
          Return True
        Else
          _Eof = True
          _MsgError = "No hay datos"
          _Cols.Initialize()
          Return False
        End If
      Else
        Save_Msg(Me, ListK.MSG_Error, "ListKey")
        _MsgError = ListK.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Always filters by Param.Empresa. It adds a name match (Parecido) or an Id match only when
  ''' TipoFiltro selects one. It returns True even with zero rows, and Eof reports emptiness. Col is
  ''' reset because the result is not a single record.
  ''' </summary>
  Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
    Try
      ' Turns the stored code into display text: a row with Tipo "TE" comes back as "Texto", "SE"
      ' as "Selección", and any other code as "".
      Dim Tipo As New TCase(New TField("A", "Tipo"), New TValue(""), "Tipo")

      Tipo.AddWhen(New TValue("SE"), New TValue("Selección"))
      Tipo.AddWhen(New TValue("TE"), New TValue("Texto"))

      Dim ListK As New TQuery(_Transaccion.Conexion)

      ListK.Selected(New TField("A", "Atributo_Id", "Id"))
      ListK.Selected(New TField("A", "Nombre", "Nombre"))
      ListK.Selected(Tipo)
      ListK.From(New TFrom("Atributo", "A", True))
      ListK.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

      If Param.TipoFiltro = TParam.Nombre Then
        ListK.Where(New TField("A", "Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
      ElseIf Param.TipoFiltro = TParam.Id Then
        ListK.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      End If


      ListK.OrdenBy(New TField("A", "Nombre"), TipoOrden.Ascendente)

      If ListK.Open Then
        _Eof = (ListK.RowCount <= 0)
        Clear()
        _Data.Tables.Add(ListK.Data)
        _MsgError = ""
        _Cols.Initialize()
        Return True
      Else
        Save_Msg(Me, ListK.MSG_Error, "List")
        _MsgError = ListK.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Runs the same query as List, but returns TRegAtributo items carrying only Id, Nombre and the
  ''' display text of Tipo; Emp_Id and Tipo_Orden are left unset. On failure it returns Nothing
  ''' rather than an empty list, with the reason in _MsgError.
  ''' </summary>
  Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegAtributo)
    Try
      Dim Atributos As New List(Of TRegAtributo)

      Dim Tipo As New TCase(New TField("A", "Tipo"), New TValue(""), "Tipo")

      Tipo.AddWhen(New TValue("SE"), New TValue("Selección"))
      Tipo.AddWhen(New TValue("TE"), New TValue("Texto"))

      Dim ListK As New TQuery(_Transaccion.Conexion)

      ListK.Selected(New TField("A", "Atributo_Id", "Id"))
      ListK.Selected(New TField("A", "Nombre", "Nombre"))
      ListK.Selected(Tipo)
      ListK.From(New TFrom("Atributo", "A", True))
      ListK.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))


      If Param.TipoFiltro = TParam.Nombre Then
        ListK.Where(New TField("A", "Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
      ElseIf Param.TipoFiltro = TParam.Id Then
        ListK.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
      End If

      ListK.OrdenBy(New TField("A", "Nombre"), TipoOrden.Ascendente)

      If ListK.Open Then
        Atributos = (
            From A As Object In ListK.Data.Rows
            Select New TRegAtributo With {.Id = A("Id"), .Nombre = A("Nombre"), .Tipo = A("Tipo")}).ToList
      Else
        Throw New Exception(ListK.MSG_Error)
      End If

      Return Atributos

    Catch ex As Exception
      _MsgError = ex.Message
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns True when at least one Articulo_Atributo row references Col.Id. False is also returned
  ''' when the query fails, with the reason left in _MsgError.
  ''' </summary>
  Public Function ExisteAtributoAsociadoArticulo() As Boolean
    Try
      Dim Query As New TQuery(_Transaccion.Conexion)

      Query.Selected(New TField("A", "Atributo_Id"))
      Query.From(New TFrom("Articulo_Atributo", "A", True))
      Query.Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

      If Query.Open Then
        If Query.RowCount > 0 Then
          Return True
        Else
          Return False
        End If
      Else
        Save_Msg(Me, Query.MSG_Error, "ExisteAtributoAsociadoArticulo")
        _MsgError = Query.MSG_Error
        Return False
      End If


    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  Protected Overrides Function GetNext_Identity() As Long

    Return 0

  End Function


  ''' <summary>
  ''' Expects _Data.Tables(0) to hold at least one row, as ListKey guarantees before calling it.
  ''' Null values of Nombre, Tipo and Tipo_Orden become "", while Atributo_Id and Emp_Id are copied
  ''' as they are.
  ''' </summary>
  Protected Overrides Sub Record_Load()

    _Cols.Initialize()
    With _Data.Tables(0).Rows(0)
      _Cols.Id = .Item("Atributo_Id")
      _Cols.Emp_Id = .Item("Emp_Id")
      _Cols.Nombre = IIf(Not IsDBNull(.Item("Nombre")), .Item("Nombre"), "")
      _Cols.Tipo = IIf(Not IsDBNull(.Item("Tipo")), .Item("Tipo"), "")
      _Cols.Tipo_Orden = IIf(Not IsDBNull(.Item("Tipo_Orden")), .Item("Tipo_Orden"), "")
    End With

  End Sub
End Class
