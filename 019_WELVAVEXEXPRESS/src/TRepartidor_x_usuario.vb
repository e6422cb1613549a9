' Manages the Repartidor_x_Usuario table, which ties a Usuario_Id within an Emp_id and CC_Id to a
' Repartidor_Id, through the TManagerTable pattern. Insert keeps a Repartidor_Id held by only one
' row per Emp_id and CC_Id. It checks Existe_RepartidorAsignado first, then deletes the user's
' current row through Remove, and writes the new row stamped with the current time. All methods
' read their ids from the shared Col record and report failure through _MsgError and a False
' result. ListKey looks up by user alone and loads the found row back into Col.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepartidor_x_usuario
    Inherits TManagerTable

    ''' <summary>
    ''' Record read by every query and refilled by Record_Load; set its ids through Col before
    ''' calling any operation.
    ''' </summary>
    Private _Cols As New TRegRepartidor_x_Usuario

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegRepartidor_x_Usuario
        Set(ByVal Value As TRegRepartidor_x_Usuario)
            _Cols = Value
        End Set
        Get
            Return _Cols
        End Get
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            ' Existe_RepartidorAsignado returns False both for "not assigned" and for a failed
            ' query. Clearing the message first makes a non-empty one afterwards the only sign of
            ' failure.
            _MsgError = ""
            Dim Asignado As Boolean = Existe_RepartidorAsignado()
            If Not String.IsNullOrEmpty(_MsgError) Then
                Return False
            End If
            ' Example: user 7 holds repartidor 3 and is switched to repartidor 5, and no row in
            ' that Emp_id and CC_Id has 5. The check passes, Remove deletes user 7's row in that
            ' scope, and a row with 5 is inserted. Had any row, even user 7's own, already held 5,
            ' the Else branch would run instead.
            If Asignado = False Then

                Dim Query As New TInsert(_Transaccion.Conexion)
                ' Remove filters on Usuario_Id, Emp_id and CC_Id but not Repartidor_Id, so it
                ' clears whatever the user had before in that scope. If Remove fails, its
                ' _MsgError is kept and nothing is inserted.
                If Not Me.Remove() Then
                    Return False
                End If
                Query.Table = "Repartidor_x_Usuario"
                Query.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                Query.Into("Emp_id", New TValue(_Cols.Emp_id))
                Query.Into("CC_Id", New TValue(_Cols.CC_Id))
                Query.Into("Repartidor_Id", New TValue(_Cols.Repartidor_Id))
                ' Date.Now is the clock of the machine running this code, not of the database
                ' server.
                Query.Into("Ult_Fec_Actualizacion", New TValue(Date.Now))
                If Query.Execute() Then
                    Insert = True
                Else
                    _MsgError = Query.MSG_Error
                    Insert = False
                End If
            Else
                ' Thrown so the Catch below turns the message into _MsgError and a False result.
                Throw New Exception("El repartidor seleccionado ya se encuentra asignado.")
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Every column is set to the same value it is filtered by. The ids therefore stay unchanged,
    ''' and only Ult_Fec_Actualizacion moves to the current time.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Query As New TUpdate(_Transaccion.Conexion)
            Query.Table = "Repartidor_x_Usuario"
            Query.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Query.SetValue("Emp_Id", New TValue(_Cols.Emp_id))
            Query.SetValue("CC_Id", New TValue(_Cols.CC_Id))
            Query.SetValue("Repartidor_Id", New TValue(_Cols.Repartidor_Id))
            Query.SetValue("Ult_Fec_Actualizacion", New TValue(Date.Now))
            Query.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Query.Where(New TField("Repartidor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Repartidor_Id))
            If Query.Execute() Then
                Modify = True
            Else
                _MsgError = Query.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Omits Repartidor_Id from the filter, so it removes every repartidor of that user within the
    ''' Emp_id and CC_Id. RemoveRepartidor_x_Usuario is the variant that also matches Repartidor_Id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Query As New TDelete(_Transaccion.Conexion)
            Query.Table = "Repartidor_x_Usuario"
            Query.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))

            If Query.Execute() Then
                Remove = True
            Else
                _MsgError = Query.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' Filters on Usuario_Id only, ignoring Emp_id and CC_Id. When several rows match, Record_Load
    ''' keeps whichever comes first in the result. Zero rows set _Eof, reset Col and give False with
    ''' "No hay datos".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Usuario_Id"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "CC_Id"))
            Query.Selected(New TField("A", "Repartidor_Id"))
            Query.From(New TFrom("Repartidor_x_Usuario", "A", True))
            Query.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If Query.Open() = True Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()

                    ListKey = False
                End If
            Else
                _MsgError = Query.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function

    ''' <summary>
    ''' True when any row in the same Emp_id and CC_Id already has this Repartidor_Id, whichever
    ''' user holds it. A failed Open or an exception also yields False, but leaves the reason in
    ''' _MsgError.
    ''' </summary>
    Public Function Existe_RepartidorAsignado() As Boolean

        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Usuario_Id"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "CC_Id"))
            Query.Selected(New TField("A", "Repartidor_Id"))
            Query.From(New TFrom("Repartidor_x_Usuario", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Query.Where(New TField("A", "Repartidor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Repartidor_Id))
            If Query.Open() = True Then
                If Query.RowCount > 0 Then

                    Return True
                Else


                    Return False
                End If
            Else
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches all four ids, so it deletes only that single assignment and leaves the user's other
    ''' rows alone.
    ''' </summary>
    Public Function RemoveRepartidor_x_Usuario() As Boolean

        Try
            Dim Query As New TDelete(_Transaccion.Conexion)
            Query.Table = "Repartidor_x_Usuario"
            Query.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Query.Where(New TField("Repartidor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Repartidor_Id))
            If Query.Execute() Then
                RemoveRepartidor_x_Usuario = True
            Else
                _MsgError = Query.MSG_Error
                RemoveRepartidor_x_Usuario = False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            RemoveRepartidor_x_Usuario = False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table into Col; call it only after a query has put at least one
    ''' row there.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Emp_id = .Item("Emp_Id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Repartidor_Id = .Item("Repartidor_Id")

        End With
    End Sub

    ''' <summary>
    ''' Fixed at 1; Insert supplies every column itself and never asks for an identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        GetNext_Identity = 1
    End Function

End Class
