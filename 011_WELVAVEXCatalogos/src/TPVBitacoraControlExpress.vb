' Tracks the last time each employee, branch and register was stamped in the
' PV_Bitacora_Control_Express table. Validar looks for a stamp from the last five minutes for the
' employee and branch. It either reports that match or refreshes the stamp through Modify, which
' updates the row and falls back to Insert when no row exists. The result is a code string or
' error text, and it is never thrown.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TPVBitacoraControlExpress
  Inherits TManagerTable

  Dim _Cols As New TRegPVBitacoraControlExpress

  Public Property Col() As TRegPVBitacoraControlExpress
    Get
      Return _Cols
    End Get
    Set(ByVal value As TRegPVBitacoraControlExpress)
      _Cols = value
    End Set
  End Property

  Sub New(ByVal pConexion As Acceso_Generico)
    MyBase.New(pConexion)
  End Sub

  Public Overrides Function Insert() As Boolean
    Try
      Dim Exec As New TInsert(_Transaccion.Conexion)

      Exec.Table = "PV_Bitacora_Control_Express"

      Exec.Into("Emp_Id", New TValue(_Cols.Emp_Id))
      Exec.Into("Suc_Id", New TValue(_Cols.Suc_Id))
      Exec.Into("Caja_Id", New TValue(_Cols.Caja_Id))
      Exec.Into("Bitacora_Fecha", New TField("Getdate()"))

      If Not Exec.Execute Then
        Throw New Exception(Exec.MSG_Error)
      End If

      Return True
    Catch ex As Exception
      Save_Msg(Me, ex.Message, "Insert")
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Works as an update-or-insert on the three keys. When RowAfected is 0, no row exists for that
  ''' employee, branch and register, so Insert creates one.
  ''' </summary>
  Public Overrides Function Modify() As Boolean
    Try
      Dim Exec As New TUpdate(_Transaccion.Conexion)
      Exec.Table = "PV_Bitacora_Control_Express"

      Exec.SetValue("Bitacora_Fecha", New TField("Getdate()"))

      Exec.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Exec.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      Exec.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
      If Not Exec.Execute Then
        Throw New Exception(Exec.MSG_Error)
      End If

      If Exec.RowAfected = 0 Then
        Return Insert()
      End If

      Return True
    Catch ex As Exception
      Save_Msg(Me, ex.Message, "Modify")
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns "IMPRIME:1" after writing a fresh stamp and "IMPRIME:2" when the first recent row
  ''' belongs to this same register. It returns an empty string when that first recent row belongs
  ''' to another register, and error text on failure.
  ''' </summary>
  Public Function Validar() As String
    Dim msgRes As String = ""
    Try
      Dim Cons As New TQuery(_Transaccion.Conexion)

      Cons.Selected(New TField("A", "Emp_Id"))
      Cons.Selected(New TField("A", "Suc_Id"))
      Cons.Selected(New TField("A", "Caja_Id"))

      Cons.Selected(New TField("A", "Bitacora_Fecha"))

      Cons.From(New TFrom("PV_Bitacora_Control_Express", "A", True))

      Cons.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
      Cons.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
      ' The window is computed on the server. With getdate at 10:00, rows stamped at 09:55 or
      ' later count as recent.
      Cons.Where(New TField("A", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TField("dateadd(MINUTE,-5,getdate())"))

      If Cons.Open Then
        If Cons.RowCount > 0 Then
          ' Only the first row is compared. If that row belongs to another register, no stamp is
          ' written and msgRes stays empty.
          If Cons.Data.Rows(0).Item("Caja_Id") = _Cols.Caja_Id Then
            msgRes = "IMPRIME:2"
          End If
        Else
          If Modify() Then
            msgRes = "IMPRIME:1"
          Else
            ' On failure this returns error text in place of a code, so callers can tell the
            ' outcome only by comparing the result against the IMPRIME codes.
            msgRes = _MsgError
          End If
        End If
      Else
        Throw New Exception(Cons.MSG_Error)
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, "Validar")
      _MsgError = ex.Message
      msgRes = ex.Message
    End Try
    Return msgRes
  End Function

End Class
