' Keeps the rows of Seg_Menu_x_Usuario, which link a Modulo_Id, Menu_Id and Rol_Id to a
' Usuario_Id, and builds the menu list of one user. Insert, Remove, ListKey and List take their
' four ids from the _Cols record that callers fill through Col. ListKey and List place query
' results in the inherited _Data, and ListKey loads the first row back into _Cols through
' Record_Load. Lista does not use _Cols: it joins Seg_Menu with this table for a given module and
' user and returns a DataTable. Errors are logged with Save_Msg and kept in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System
Imports Welvavex.Parametros
Imports System.Collections.Generic
Imports System.Data.SqlClient
Namespace WELVAVEX.Seguridad
Public Class TSegMenuXUsuario : Inherits TManagerTable

    ''' <summary>
    ''' Current record: the four ids it holds filter every statement except Lista.
    ''' </summary>
    Dim _Cols As New TRegSegMenuXUsuario

    Public Sub New(pConexion as Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Must hold all four ids before Insert, Remove or ListKey, since each one uses every id.
    ''' </summary>
    Public Property Col As TRegSegMenuXUsuario
        Set(value As TRegSegMenuXUsuario)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim Org As New TInsert(_Transaccion.Conexion)
            Org.Table = "Seg_Menu_x_Usuario"
            Org.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
            Org.Into("Menu_Id",  New TValue(_Cols.Menu_Id) )
            Org.Into("Rol_Id",  New TValue(_Cols.Rol_Id) )
            Org.Into("Usuario_Id",  New TValue(_Cols.Usuario_Id) )

            ' The stamp is the local clock of the machine running this code, not the database
            ' time.
            Org.Into("MxU_Fec_Actualizacion", New TValue(Now))
            ' A failed execute logs the builder's message with the method name, while exceptions
            ' are logged with their Source in the catch.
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
        ' Sends nothing and always reports False.
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim DEL As New TDelete(_Transaccion.Conexion)

            DEL.Table = "Seg_Menu_x_Usuario"
            ' Every one of the four ids gets an equality filter, Rol_Id and Usuario_Id included.
            DEL.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            DEL.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            DEL.Where(New TField("Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
            DEL.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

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
            Q.Selected(New TField("A", "Usuario_Id"))
            Q.From(New TFrom("Seg_Menu_x_Usuario", "A", True))

            Q.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Q.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Q.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
            Q.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            ' Zero rows is treated as failure: _Eof is set True, _MsgError gets "No hay datos" and
            ' _Cols is reset. A failed Open leaves _Eof and _Data unchanged.
            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Q.Data)
                    ' Record_Load reads Tables(0) row 0, so _Data must already hold this result.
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
    ''' Returns True even for an empty result and only _Eof shows it: RowCount 0 gives _Eof = Not (0
    ''' &gt; 0) = True.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Modulo_Id"))
            Q.Selected(New TField("A", "Menu_Id"))
            Q.Selected(New TField("A", "Rol_Id"))
            Q.Selected(New TField("A", "Usuario_Id"))
            Q.From(New TFrom("Seg_Menu_x_Usuario", "A", True))


            Q.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Modulo_Id))
            Q.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Menu_Id))
            Q.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Rol_Id))
            Q.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If Q.Open Then
                _Eof = Not (Q.RowCount > 0)
                Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                ' The filter ids are cleared after loading, so the caller reads the rows from
                ' _Data.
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
    ''' Returns the Seg_Menu entries of module pModulo_Id that user pUsuarioID is linked to, with
    ''' columns ID, Padre, Nombre, Imagen and UsuarioID. No match gives an empty DataTable, while a
    ''' failed query or exception gives Nothing, so callers can tell an empty menu from an error.
    ''' </summary>
    Public Function Lista(pModulo_Id As Int32, pUsuarioID As Int32) As DataTable
        Dim vDataTable As New DataTable

        Try
            ' Inner join: a menu appears only if this table has a row with the same Menu_Id and
            ' Modulo_Id for the user. Rol_Id is not joined, so a user linked to one menu through
            ' two Rol_Id values gets that menu twice.
            Dim q1 As New TJoin(TTipoJoin.Inner, "Seg_Menu_x_Usuario", "B", True)
            q1.Where(New TField("A", "Menu_Id"), OperadoresFiltros.Igual, New TField("B", "Menu_Id"))
            q1.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TField("B", "Modulo_Id"))
            q1.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioID))

            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Menu_Id", "ID"))
            Q.Selected(New TField("A", "Menu_Padre", "Padre"))
            Q.Selected(New TField("A", "Menu_Nombre_Corto", "Nombre"))
            Q.Selected(New TField("A", "Menu_Imagen", "Imagen"))
            Q.Selected(New TField("B", "Usuario_Id", "UsuarioID"))

            Q.From(New TFrom("Seg_Menu", "A", True))
            Q.From(q1)
            ' The module filter is on the Seg_Menu side; the join already ties B.Modulo_Id to it.
            Q.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))


            If Q.Open Then
                If Q.Data.Rows.Count > 0 Then
                    vDataTable = Q.Data
                End If
            Else
                ' Throwing sends query failures to the same catch as exceptions, so both return
                ' Nothing.
                Throw New Exception(Q.MSG_Error)
            End If
            Lista = vDataTable
        Catch ex As Exception
            Call Save_Msg(ex, "Metodo Lista en Clase TSegMenuXUsuario", ex.Message)
            _MsgError = ex.Message
            Lista = Nothing
        End Try
    End Function

  
    ''' <summary>
    ''' Precondition: at least one row in the first table, which ListKey ensures. CInt throws on a
    ''' DBNull id.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Modulo_Id = CInt(.Item("Modulo_Id"))
            _Cols.Menu_Id = CInt(.Item("Menu_Id"))
            _Cols.Rol_Id = CInt(.Item("Rol_Id"))
            _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' Always 1, because the key is the four ids the caller gives.
        Return 1
    End Function

End Class
End Namespace
