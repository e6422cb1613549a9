' Keeps the rows of Seg_Menu_x_Rol, each linking a Modulo_Id and Menu_Id to a Rol_Id, behind the
' TManagerTable operations. A caller fills the three ids in Col and then calls Insert, Remove,
' ListKey or List, and every statement takes its values from that one _Cols record. ListKey and
' List put the query result in the inherited _Data, and ListKey then copies the first row back
' into _Cols through Record_Load. Failures are logged with Save_Msg, kept in _MsgError and
' returned as False instead of being thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System
Imports Welvavex.Parametros
Imports System.Collections.Generic
Imports System.Data.SqlClient
Namespace WELVAVEX.Seguridad
Public Class TSegMenuXRol : Inherits TManagerTable

    ''' <summary>
    ''' Current record: its ids are the input of every statement and, after a successful ListKey,
    ''' also the output.
    ''' </summary>
    Dim _Cols As New TRegSegMenuXRol

    Public Sub New(pConexion as Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Callers set the ids here before calling Insert, Remove, ListKey or List.
    ''' </summary>
    Public Property Col As TRegSegMenuXRol
        Set(value As TRegSegMenuXRol)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim Org As New TInsert(_Transaccion.Conexion)
            Org.Table = "Seg_Menu_x_Rol"
            Org.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
            Org.Into("Menu_Id",  New TValue(_Cols.Menu_Id) )
            Org.Into("Rol_Id",  New TValue(_Cols.Rol_Id) )


            ' The update stamp is taken from the clock of the machine running this code (Now), not
            ' from the database server.
            Org.Into("MxR_Fec_Actualizacion", New TValue(Now))
            ' A failed execute logs the builder's own message under the method name, while an
            ' exception goes to the catch and is logged with its Source instead.
            If Org.Execute() Then
                Insert = True
            Else
                Call Save_Msg(Me, Org.MSG_Error, "Insert")
                _MsgError = Org.MSG_Error
                Insert = False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        ' No statement is sent, so the result is always False.
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim DEL As New TDelete(_Transaccion.Conexion)

            DEL.Table = "Seg_Menu_x_Rol"
            ' Each key column gets an equality filter built from the current _Cols values.
            DEL.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            DEL.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            DEL.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

            If CType(DEL, WELVAVEX.AccesoDatos.TModify).Execute() Then
                Remove = True
            Else
                Call Save_Msg(Me, DEL.MSG_Error, "Remove")
                _MsgError = DEL.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Modulo_Id"))
            Q.Selected(New TField("A", "Menu_Id"))
            Q.Selected(New TField("A", "Rol_Id"))
            Q.From(New TFrom("Seg_Menu_x_Rol", "A", True))

            Q.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Q.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Q.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

            ' A query that opens but finds nothing still counts as failure here: _Eof becomes
            ' True, _MsgError is set to "No hay datos" and _Cols is reset. If Open itself fails,
            ' _Eof and _Data are not touched.
            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Q.Data)
                    ' Record_Load reads Tables(0) row 0, so the result has to be in _Data before
                    ' this call.
                    Me.Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Call Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Filters on the current _Cols ids and, unlike ListKey, returns True even when no row matches,
    ''' so callers check _Eof. Example: RowCount 0 gives _Eof = Not (0 &gt; 0) = True while List is
    ''' still True.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Modulo_Id"))
            Q.Selected(New TField("A", "Menu_Id"))
            Q.Selected(New TField("A", "Rol_Id"))
            Q.From(New TFrom("Seg_Menu_x_Rol", "A", True))


            Q.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Q.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Q.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))

            If Q.Open Then
                _Eof = Not (Q.RowCount > 0)
                Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                ' _Cols is reset after the load, so the ids used as filter are gone and the rows
                ' must be read from _Data.
                _Cols.Initialize()
                List = True
            Else
                Call Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                List = False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function


  
    ''' <summary>
    ''' Needs at least one row in the first table, which ListKey checks before calling. CInt throws
    ''' if any id column is DBNull.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Modulo_Id = CInt(.Item("Modulo_Id"))
            _Cols.Menu_Id = CInt(.Item("Menu_Id"))
            _Cols.Rol_Id = CInt(.Item("Rol_Id"))
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' Constant 1: the row key comes wholly from the ids the caller supplies.
        Return 1
    End Function

End Class
End Namespace
