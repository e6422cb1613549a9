' Keeps the links between an alert and branches in the PV_Alerta_Sucursal table. Insert adds one
' link from Col and reads its generated Id back into Col. Lista_Localizacion reads the links for
' Col.Alerta_Id. Insertar_Lista_Sucursal syncs a list of branches by calling the private existence
' check, insert and delete helpers once per entry. Every query runs on the inherited _Transaccion
' connection, and failures are reported through _MsgError instead of being thrown to the caller.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES.Metodos

Public Class TPVAlertaSucursal
  Inherits TManagerTable

  ''' <summary>
  ''' Insert and Lista_Localizacion read their input from these values, and Insert writes the new
  ''' identity into its Id.
  ''' </summary>
  Dim _Cols As New TRegPVAlertaSucursal
  Dim _Bitacora As New TBitacoraSQL


  Public Property Col() As TRegPVAlertaSucursal
    Get
      Return _Cols
    End Get
    Set(ByVal value As TRegPVAlertaSucursal)
      _Cols = value
    End Set
  End Property

  Sub New(ByVal pConexion As Acceso_Generico)
    MyBase.New(pConexion)
  End Sub

  Protected Overrides Function GetNext_Identity() As Long
  End Function

  Public Overrides Function Insert() As Boolean
    Try
      Dim Exec As New TInsert(_Transaccion.Conexion)

      Exec.Table = "PV_Alerta_Sucursal"

      Exec.Into("PV_Alerta_Id", New TValue(_Cols.Alerta_Id))
      Exec.Into("Sucursal_Id", New TValue(_Cols.Sucursal_Id))
      Exec.Into("PV_Alerta_Sucursal_Fec_Actualizacion", New TValue(Now))

      If Exec.Execute Then
        Dim Cons As New TQuery(_Transaccion.Conexion)
        ' @@IDENTITY is read on the same connection right after the insert, so it returns the
        ' value generated by that insert.
        Cons.Selected(New TField("@@IDENTITY"))
        If Cons.Open Then
          _Cols.Id = Cons.Data.Rows(0).Item(0)
        Else
          Throw New Exception(Cons.MSG_Error)
        End If
        Return True
      Else
        Save_Msg(Me, Exec.MSG_Error, "Insert")
        _MsgError = Exec.MSG_Error
        Return False
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
  End Function

  Public Overrides Function ListKey() As Boolean

  End Function

  Public Overrides Function Modify() As Boolean

  End Function

  Protected Overrides Sub Record_Load()

  End Sub

  Public Overrides Function Remove() As Boolean

  End Function

  ''' <summary>
  ''' Filters only on Col.Alerta_Id and fills just Id and Sucursal_Id, so Alerta_Id and Activo keep
  ''' their defaults in the results. An error returns Nothing, while no matching rows return an
  ''' empty list, and callers must tell these two apart.
  ''' </summary>
  Public Function Lista_Localizacion() As List(Of TRegPVAlertaSucursal)
    Try
      Dim cons As New TQuery(_Transaccion.Conexion)
      Dim Lista As New List(Of TRegPVAlertaSucursal)


      cons.Selected(New TField("A", "PV_Alerta_Sucursal_Id", "Id"))
      cons.Selected(New TField("A", "Sucursal_Id", "Sucursal_Id"))

      cons.From(New TFrom("PV_Alerta_Sucursal", "A", True))

      cons.Where(New TField("A", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Alerta_Id))

      If cons.Open Then
        Lista = (From A As Object In cons.Data.Rows
                 Select New TRegPVAlertaSucursal With
                        {
                        .Id = A("Id"),
                        .Sucursal_Id = A("Sucursal_Id")
                        }).ToList
      Else
        Throw New Exception(cons.MSG_Error)
      End If

      Return Lista
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Brings the stored links in line with each entry's Activo flag. For example, Activo=True for
  ''' branch 7 with no link inserts one, Activo=False with a link deletes it, and Activo=True with
  ''' an existing link does nothing. The loop stops at the first failure, and changes already made
  ''' for earlier entries are not undone here.
  ''' </summary>
  Public Function Insertar_Lista_Sucursal(ByVal pListaSuc As List(Of TRegPVAlertaSucursal)) As Boolean
    Try
      For Each A As TRegPVAlertaSucursal In pListaSuc
        ' The check throws instead of returning False when its query fails, so a failed lookup is
        ' not treated as a missing link and never causes a duplicate insert.
        If ListDetalle_Sucursal(A.Alerta_Id, A.Sucursal_Id) = False Then
          If A.Activo Then
            If Insertar_Sucursal(A.Alerta_Id, A.Sucursal_Id) = False Then
              Throw New Exception(_MsgError)
            End If
          End If
        Else
          If Not A.Activo Then
            If Eliminar_Unica_Sucursal(A.Alerta_Id, A.Sucursal_Id) = False Then
              Throw New Exception(_MsgError)
            End If
          End If
        End If
      Next
      Return True
    Catch ex As Exception
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' True only when at least one row links this alert and branch. A failure is raised to the caller.
  ''' </summary>
  Private Function ListDetalle_Sucursal(ByVal pAlerta_Id As Long, ByVal pSuc_Id As Long) As Boolean
    Try
      Dim cons As New TQuery(_Transaccion.Conexion)

      cons.Selected(New TField("A", "PV_Alerta_Sucursal_Id"))
      cons.Selected(New TField("A", "Sucursal_Id"))
      cons.Selected(New TField("A", "PV_Alerta_Sucursal_Fec_Actualizacion"))


      cons.From(New TFrom("PV_Alerta_Sucursal", "A", True))

      cons.Where(New TField("A", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(pAlerta_Id))
      cons.Where(New TField("A", "Sucursal_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
      If cons.Open Then
        If cons.RowCount > 0 Then
          Return True
        Else
          Return False
        End If
      Else
        Throw New Exception(cons.MSG_Error)
      End If
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Unlike Insert, this takes the timestamp from the server with Getdate(), and it leaves Col
  ''' untouched.
  ''' </summary>
  Private Function Insertar_Sucursal(ByVal pAlerta_Id As Long, ByVal pSucId As Long) As Boolean
    Try
      Dim Exec As New TInsert(_Transaccion.Conexion)

      Exec.Table = "PV_Alerta_Sucursal"

      Exec.Into("PV_Alerta_Id", New TValue(pAlerta_Id))
      Exec.Into("Sucursal_Id", New TValue(pSucId))
      Exec.Into("PV_Alerta_Sucursal_Fec_Actualizacion", New TField("Getdate()"))

      If Exec.Execute Then
        Dim Cons As New TQuery(_Transaccion.Conexion)
        Cons.Selected(New TField("IDENT_CURRENT('PV_Alerta_Sucursal')"))
        If Cons.Open Then

        End If
      Else
        _MsgError = Exec.MSG_Error
        Return False
      End If

      Return True
    Catch ex As Exception
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Records each matching row's Id in the TBitTablaBorrar log before deleting the rows that match
  ''' both ids. If any log insert fails, the exception skips the delete and the method returns
  ''' False.
  ''' </summary>
  Private Function Eliminar_Unica_Sucursal(ByVal pAlerta_Id As Long, ByVal pSuc_Id As Long) As Boolean
    Try
      Dim bitSerie As New TBitTablaBorrar(_Transaccion.Conexion)

      Dim cons As New TQuery(_Transaccion.Conexion)
      cons.Selected(New TField("PV_Alerta_Sucursal_Id"))
      cons.From(New TFrom("PV_Alerta_Sucursal", "A", True))
      cons.Where(New TField("A", "PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(pAlerta_Id))
      cons.Where(New TField("A", "Sucursal_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

      If Not cons.Open Then
        Throw New Exception(cons.MSG_Error)
      Else
        For Each item As DataRow In cons.Data.Rows
          ' The same bitSerie object is reused, so both columns are set again before each Insert,
          ' giving one log row per deleted Id.
          bitSerie.Col.Tabla_Nombre = "PV_Alerta_Sucursal"
          bitSerie.Col.Consecutivo = item.Item("PV_Alerta_Sucursal_Id")
          If Not bitSerie.Insert Then
            Throw New Exception(bitSerie.MSG_Error)
          End If
        Next
      End If

      Dim del As New TDelete(_Transaccion.Conexion)

      del.Table = "PV_Alerta_Sucursal"
      ' These are the same two filters as the query above, so the rows that get logged are the
      ' rows that get deleted.
      del.Where(New TField("PV_Alerta_Id"), OperadoresFiltros.Igual, New TValue(pAlerta_Id))
      del.Where(New TField("Sucursal_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

      If Not del.Execute Then
        Throw New Exception(del.MSG_Error)
      End If

      Return True
    Catch ex As Exception
      _MsgError = ex.Message
      Return False
    End Try
  End Function

End Class
