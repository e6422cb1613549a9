' Reads and writes the characteristic rows of one item in one company in the
' Articulo_Caracteristicas table, through the TQuery, TInsert, TUpdate and TDelete builders on the
' shared transaction's connection. The record in _Cols is the class's working state: callers fill
' its key fields before ListKey, Insert_unitario or Modify_Unitario, and Record_Load fills it back
' from the first fetched row. List leaves its grid in _Data, and ArticuloCaracteristicas_Guarda
' later rewrites the item's rows from that grid. Errors are not thrown to callers; each method
' logs through MENSAJES, keeps the text in _MsgError and returns False or Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TArticuloCaracteristicas
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Shared working record: ListKey, GetNext_Identity and the single-row writers read its Emp_Id,
    ''' Articulo_Id and Caract_Id, so those must be set before calling them.
    ''' </summary>
    Private _Cols As TRegArticuloCaracteristicas = New TRegArticuloCaracteristicas
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' Returns the same instance the methods read and fill; assigning a new one replaces the
    ''' working record for every later call.
    ''' </summary>
    Public Property Col As WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' The inherited Insert, Remove and Modify do nothing and report failure; writes go through
    ''' Insert_unitario, Modify_Unitario, Eliminar_Unitario and ArticuloCaracteristicas_Guarda.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function
    Public Overrides Function Remove() As Boolean
        Return False
    End Function
    Public Overrides Function Modify() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Fetches one characteristic by the full key taken from _Cols. On a hit, the rows go to _Data
    ''' and the first row is copied into _Cols; with no hit, _Eof is set and _Cols is reset, so its
    ''' keys are lost for the next call.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(Me._Transaccion.Conexion)
            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Articulo_Id"))
            sql.Selected(New TField("A", "Caract_Id"))
            sql.Selected(New TField("A", "Caract_Nombre"))
            sql.Selected(New TField("A", "Caract_Orden"))
            sql.Selected(New TField("A", "Caract_Descripcion"))
            sql.Selected(New TField("A", "Caract_Fec_Actualizacion"))
            sql.From(New TFrom("Articulo_Caracteristicas", "A", True))
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Caract_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caract_Id))
            sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If sql.Open Then
                If sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    ' Safe to read row 0 here, because this branch only runs when RowCount is
                    ' above zero.
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, sql.MSG_Error, "ListKey")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads all characteristics of the item, sorted by Caract_Orden, into _Data under the aliases
    ''' Id, Nombre, Descripcion and Orden. These are the column names ArticuloCaracteristicas_Guarda
    ''' reads later. An empty result still returns True, with _Eof set to True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(Me._Transaccion.Conexion)
            sql.Selected(New TField("A", "Caract_Id", "Id"))
            sql.Selected(New TField("A", "Caract_Nombre", "Nombre"))
            sql.Selected(New TField("A", "Caract_Descripcion", "Descripcion"))
            sql.Selected(New TField("A", "Caract_Orden", "Orden"))
            sql.From(New TFrom("Articulo_Caracteristicas", "A", True))
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            sql.OrdenBy(New TField("A", "Caract_Orden"), TipoOrden.Ascendente)
            If sql.Open Then
                _Eof = sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sql.Data)
                _MsgError = ""
                ' _Cols is reset rather than loaded, so after List it holds no current record.
                _Cols.Initialize()
            Else
                MENSAJES.Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same query as List, but it returns new record objects and leaves _Data untouched. Only
    ''' Caract_Id, Nombre, Descripcion and Orden are set on each item. No rows gives an empty list;
    ''' a failed query goes through the Catch and yields Nothing, with the error kept in _MsgError.
    ''' </summary>
    Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas)
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Dim Datos As New List(Of WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas)
            Sql.Selected(New TField("A", "Caract_Id", "Id"))
            Sql.Selected(New TField("A", "Caract_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Caract_Descripcion", "Descripcion"))
            Sql.Selected(New TField("A", "Caract_Orden", "Orden"))
            Sql.From(New TFrom("Articulo_Caracteristicas", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Sql.OrdenBy(New TField("A", "Caract_Orden"), TipoOrden.Ascendente)
            If Sql.Open Then
                Datos = (From A In Sql.Data.Rows().Cast(Of Object) Select New TRegArticuloCaracteristicas With
                         {.Caract_Id = A("Id"),
                          .Nombre = A("Nombre"),
                          .Descripcion = A("Descripcion"),
                          .Orden = A("Orden")
                          }).ToList
            Else
                Throw New Exception(Sql.MSG_Error)
            End If
            Return Datos
        Catch ex As Exception
            _MsgError = ex.Message
            Lista = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one characteristic from _Cols. Both Caract_Id and Caract_Orden come from separate
    ''' GetNext_Identity calls made before the insert runs, so they get the same number: with a
    ''' current highest id of 7, both are 8.
    ''' </summary>
    Public Function Insert_unitario() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)
            With Sql
                .Table = "Articulo_Caracteristicas"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Caract_Id", New TValue(Me.GetNext_Identity))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Caract_Nombre", New TValue(_Cols.Nombre))
                .Into("Caract_Descripcion", New TValue(_Cols.Descripcion))
                .Into("Caract_Orden", New TValue(Me.GetNext_Identity))
                .Into("Caract_Fec_Actualizacion", New TValue(Now))
            End With
            If Sql.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates only the name, the description and the timestamp of the row matched by the three key
    ''' fields in _Cols; Caract_Orden is left as stored.
    ''' </summary>
    Public Function Modify_Unitario() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)
            With Sql
                .Table = "Articulo_Caracteristicas"
                .SetValue("Caract_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Caract_Descripcion", New TValue(_Cols.Descripcion))
                .SetValue("Caract_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Caract_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caract_Id))
            End With
            If Sql.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one characteristic, then renumbers the rest from pDs. Each row of pDs.Tables(0) must
    ''' carry Caract_Id, Articulo_Id and IdNew. For example, after deleting id 2 of 1..3, a row with
    ''' Caract_Id 3 and IdNew 2 moves that characteristic to id 2.
    ''' </summary>
    Public Function Eliminar_Unitario(ByVal pEmp_Id As Integer, pArt_id As String, pCaractId As Integer, pDs As DataSet) As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)
            With Sql
                .Table = "Articulo_Caracteristicas"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))
                .Where(New TField("Caract_Id"), OperadoresFiltros.Igual, New TValue(pCaractId))
            End With
            If Sql.Execute Then
                Dim qUpd As New TUpdate(_Transaccion.Conexion)
                ' Rows are renumbered in table order, and the first failed update returns False at
                ' once. The delete and any earlier updates have already run by then.
                For Each oRow As DataRow In pDs.Tables(0).Rows
                    With qUpd
                        ' The same TUpdate is reused, so Clear drops the previous row's table,
                        ' values and filters before the next one is built.
                        .Clear()
                        .Table = "Articulo_Caracteristicas"
                        .SetValue("Caract_Id", New TValue(oRow.Item("IdNew")))
                        ' The company filter uses the parameter, while the item and the old id
                        ' come from the row itself.
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                        .Where(New TField("Caract_Id"), OperadoresFiltros.Igual, New TValue(oRow.Item("Caract_Id")))
                        .Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(oRow.Item("Articulo_Id")))
                        If Not .Execute Then
                            MENSAJES.Save_Msg(Me, .MSG_Error, "Modificar")
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    End With
                Next
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of _Data, under the unaliased column names from ListKey, into a freshly
    ''' reset _Cols; _Data must already hold a table with at least one row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Caract_Id = .Item("Caract_Id")
            _Cols.Nombre = .Item("Caract_Nombre")
            _Cols.Orden = .Item("Caract_Orden")
            _Cols.Descripcion = .Item("Caract_Descripcion")
            _Cols.Fec_Actualizacion = .Item("Caract_Fec_Actualizacion")
        End With
    End Sub
    ''' <summary>
    ''' Next id is the highest Caract_Id for this company and item plus one; highest 7 gives 8. No
    ''' rows gives NULL, so 1. A failed query throws with the query's error. There
    ''' is no Try here, so exceptions reach the caller's handler.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)

        Sql.Selected(New TMax(New TField("A", "Caract_Id"), "Maximo"))
        Sql.From(New TFrom("Articulo_Caracteristicas", "A", True))
        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
        Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Articulo_Id))
        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Deletes every characteristic of the item in the company; only ArticuloCaracteristicas_Guarda
    ''' calls it, as the first step of a full rewrite.
    ''' </summary>
    Private Function ArticuloCaracteristica_Elimina(ByVal pParam As ParamFilter) As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)
            With Sql
                .Table = "Articulo_Caracteristicas"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))
            End With
            If Sql.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the item's characteristics with the rows now in _Data.Tables(0). That grid is
    ''' normally loaded by List and then edited, since Nombre, descripcion and Orden are read under
    ''' List's aliases. The stored rows are deleted first, then each grid row is inserted with a new
    ''' Caract_Id. Orden is kept from the grid.
    ''' </summary>
    Public Function ArticuloCaracteristicas_Guarda(ByVal pParam As ParamFilter) As Boolean
        Try
            Dim RetSave As Boolean

            ' If the delete fails, nothing is inserted and RetSave stays False.
            If ArticuloCaracteristica_Elimina(pParam) Then
                ' A missing _Data, or a grid with no rows, leaves RetSave False. In the empty-grid
                ' case the delete has already removed the item's stored rows.
                If Not IsNothing(_Data) Then

                    For Each Fila As DataRow In _Data.Tables(0).Rows
                        _Cols.Descripcion = Fila.Item("descripcion")
                        _Cols.Nombre = Fila.Item("Nombre")
                        _Cols.Orden = Fila.Item("Orden")
                        _Cols.Emp_Id = pParam.Empresa
                        _Cols.Articulo_Id = pParam.Articulo
                        Dim sql As New TInsert(Me._Transaccion.Conexion)
                        With sql
                            .Table = "Articulo_Caracteristicas"
                            .Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
                            ' After the delete, the first row's MAX lookup finds no rows and gets
                            ' 1; each later row gets the highest id left by the earlier inserts,
                            ' plus one.
                            .Into("Caract_Id", New WELVAVEX.AccesoDatos.TValue(Me.GetNext_Identity))
                            .Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Articulo_Id))
                            .Into("Caract_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Nombre))
                            .Into("Caract_Descripcion", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Descripcion))
                            .Into("Caract_Orden", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Orden))
                            .Into("Caract_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
                        End With
                        If sql.Execute Then
                            RetSave = True
                        Else
                            MENSAJES.Save_Msg(Me, sql.MSG_Error, "Insert")
                            _MsgError = sql.MSG_Error
                            ' A failed insert stops the loop and returns False; rows inserted
                            ' before it, and the delete, are not undone here.
                            Return False
                        End If
                    Next

                End If
            End If
            Return RetSave
        Catch ex As Exception
            ' Exceptions record a message and return False.
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every characteristic of every item in one company, with both keys filled on each
    ''' record. A query that runs but finds nothing gives an empty list, while a failed query or an
    ''' exception gives Nothing.
    ''' </summary>
    Public Function ArticuloCaracateristica_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas)
        Try
            Dim sql As New TQuery(Me._Transaccion.Conexion)
            Dim pDatos As New List(Of WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas)
            sql.Selected(New TField("A", "Emp_Id", "EmpId"))
            sql.Selected(New TField("A", "Caract_Id", "Id"))
            sql.Selected(New TField("A", "Articulo_Id", "ArticuloId"))
            sql.Selected(New TField("A", "Caract_Nombre", "Nombre"))
            sql.Selected(New TField("A", "Caract_Descripcion", "Descripcion"))
            sql.Selected(New TField("A", "Caract_Orden", "Orden"))
            sql.From(New TFrom("Articulo_Caracteristicas", "A", True))
            ' Only the company filter applies, so the whole company's rows come back unsorted.
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If sql.Open Then
                If sql.RowCount > 0 Then
                    pDatos = (From A In sql.Data.Rows().Cast(Of Object) Select New TRegArticuloCaracteristicas With
                          {.Emp_Id = A("EmpId"),
                           .Caract_Id = A("Id"),
                           .Articulo_Id = A("ArticuloId"),
                           .Nombre = A("Nombre"),
                           .Descripcion = A("Descripcion"),
                           .Orden = A("Orden")
                           }).ToList
                End If
            Else
                pDatos = Nothing
            End If
            Return pDatos
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
