' Manages rows of the Marca_Comercial_x_Cadena table, each linking a Marca_Comercial_Id to a
' Cadena_Id and a Cliente_Id, through the WELVAVEX.AccesoDatos query builders on the connection of
' the inherited _Transaccion. The record in _Cols is shared state: callers fill its fields first,
' and Insert, Remove, ListKey, ListKey_Cliente and ExisteCadenaAsociada read them as the values to
' write or filter on. Single-row loads copy the first result row back into _Cols through
' Record_Load. List instead keeps the whole result in _Data and resets _Cols, and Lista returns a
' fresh list of records. Failures are logged through MENSAJES.Metodos.Save_Msg and kept in
' _MsgError, and the methods return False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TMarcaComercialxCadena
    Inherits TManagerTable

    ''' <summary>
    ''' Current record, used both as input (values to insert, filter keys) and as output of the
    ''' single-row loads.
    ''' </summary>
    Private _Cols As New TRegMarcaComercialxCadena

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the same instance held in _Cols, so fields a caller sets on it are what the next
    ''' query call reads. Assigning replaces the whole record.
    ''' </summary>
    Public Property Col() As TRegMarcaComercialxCadena
        Get
            Col = _Cols
        End Get
        Set(ByVal value As TRegMarcaComercialxCadena)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the four link fields from _Cols and stamps Fec_Actualizacion with the local clock. Id
    ''' is not written; it is read back from the identity after the insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Dim Qy As WELVAVEX.AccesoDatos.TInsert

        Try

            Qy = New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Qy.Table = "Marca_Comercial_x_Cadena"
            Qy.Into("Marca_Comercial_Id", New TValue(_Cols.Marca_Comercial_Id))
            Qy.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Qy.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Qy.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Qy.Into("Fec_Actualizacion", New TValue(Now))
            If Qy.Execute Then
                Dim iqy As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                ' The new key is read with @@IDENTITY on the same connection. If this query
                ' fails to open, Insert still returns True and _Cols.Id keeps its previous
                ' value.
                iqy.Selected(New TField("@@IDENTITY"))
                If iqy.Open Then
                    _Cols.Id = CType(iqy.Data.Rows(0)(0), Integer)
                End If
                Insert = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "Insert")
                _MsgError = Qy.MSG_Error
                Insert = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Insert = False
        End Try

    End Function

    Public Overrides Function Modify() As Boolean
        Modify = True
    End Function

    ''' <summary>
    ''' Deletes by primary key only, so _Cols.Id must already hold the row's key, from Insert or a
    ''' load. _Cols is left unchanged after the delete.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Dim Qy As WELVAVEX.AccesoDatos.TDelete

        Try

            Qy = New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            Qy.Table = "Marca_Comercial_x_Cadena"
            Qy.Where(New TField("Marca_Comercial_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Qy.Execute Then
                Remove = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "Remove")
                _MsgError = Qy.MSG_Error
                Remove = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Remove = False
        End Try

    End Function

    ''' <summary>
    ''' Loads the single row whose key equals _Cols.Id. On a hit, _Cols is refilled from that row.
    ''' On no rows, _Cols is reset, so the Id that was searched for is lost and must be set again
    ''' before retrying.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Dim Qy As WELVAVEX.AccesoDatos.TQuery

        Try
            Qy = New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Qy.Selected(New TField("A", "Marca_Comercial_x_Cadena_Id"))
            Qy.Selected(New TField("A", "Marca_Comercial_Id"))
            Qy.Selected(New TField("A", "Cadena_Id"))
            Qy.Selected(New TField("A", "Cliente_Id"))
            Qy.Selected(New TField("A", "Usuario_Id"))
            Qy.From(New TFrom("Marca_Comercial_x_Cadena", "A", True))
            Qy.Where(New TField("Marca_Comercial_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Qy.Open Then
                If Qy.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0).Rows(0), so the table added next must be
                    ' the first one in _Data.
                    Me.Clear()
                    _Data.Tables.Add(Qy.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ListKey")
                _MsgError = Qy.MSG_Error
                ListKey = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            ListKey = False
        End Try

    End Function

    ''' <summary>
    ''' Filters on _Cols.Marca_Comercial_Id and orders by key ascending. The key is aliased as Id,
    ''' so the table kept in _Data has an Id column rather than Marca_Comercial_x_Cadena_Id, and
    ''' Record_Load is not called here.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim Qy As WELVAVEX.AccesoDatos.TQuery

        Try

            Qy = New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Qy.Selected(New TField("A", "Marca_Comercial_x_Cadena_Id", "Id"))
            Qy.Selected(New TField("A", "Marca_Comercial_Id"))
            Qy.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            Qy.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            Qy.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Qy.From(New TFrom("Marca_Comercial_x_Cadena", "A", True))

            Qy.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Comercial_Id))

            Qy.OrdenBy(New TField("A", "Marca_Comercial_x_Cadena_Id"), TipoOrden.Ascendente)

            If Qy.Open Then

                ' An empty result still returns True, unlike ListKey. Callers tell "no rows" apart
                ' from a failure through _Eof.
                _Eof = Qy.RowCount <= 0

                Me.Clear()

                _Data.Tables.Add(Qy.Data)

                _MsgError = ""

                ' Resets _Cols after the load, including the Marca_Comercial_Id used as the
                ' filter. A caller that reuses it must set it again.
                _Cols.Initialize()

                List = True

            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "List")
                _MsgError = Qy.MSG_Error
                List = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            List = False
        End Try

    End Function

    ''' <summary>
    ''' Uses Param.Id as the Marca_Comercial_Id filter and leaves _Data and _Cols untouched. It
    ''' returns an empty list when nothing matches and Nothing on failure, with the reason in
    ''' _MsgError.
    ''' </summary>
    Public Overloads Function Lista(ByVal Param As ParamFilter) As List(Of TRegMarcaComercialxCadena)
        Dim Qy As WELVAVEX.AccesoDatos.TQuery
        Try

            Qy = New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Dim ListaRegistros As New List(Of TRegMarcaComercialxCadena)

            Qy.Selected(New TField("A", "Marca_Comercial_x_Cadena_Id", "Id"))
            Qy.Selected(New TField("A", "Marca_Comercial_Id"))
            Qy.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            Qy.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            Qy.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Qy.From(New TFrom("Marca_Comercial_x_Cadena", "A", True))

            Qy.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            Qy.OrdenBy(New TField("A", "Marca_Comercial_x_Cadena_Id"), TipoOrden.Ascendente)

            If Qy.Open Then
                ' Each row is mapped by the alias names given in Selected above, so any alias
                ' change there must be made here too.
                Dim query = From A In Qy.Data.Rows
                            Select New TRegMarcaComercialxCadena With {
                                .Id = A("Id"),
                                .Marca_Comercial_Id = A("Marca_Comercial_Id"),
                                .Cadena_Id = A("Cadena_Id"),
                                .Usuario_Id = A("Usuario_Id"),
                                .Cliente_Id = A("Cliente_Id")
                            }

                ListaRegistros = query.ToList
            Else
                ' Throwing sends a failed open to the Catch block, so logging and the Nothing
                ' result are handled in one place.
                Throw New Exception(Qy.MSG_Error)
            End If

            Lista = ListaRegistros

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Lista = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks for a row with a condition on each of Cadena_Id, Cliente_Id and Marca_Comercial_Id
    ''' taken from _Cols. A False result alone does not separate "no such row" from a failed query;
    ''' only the failure paths write _MsgError.
    ''' </summary>
    Public Function ExisteCadenaAsociada() As Boolean

        Dim Qy As WELVAVEX.AccesoDatos.TQuery

        Try

            Qy = New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Qy.Selected(New TField("A", "Marca_Comercial_x_Cadena_Id"))

            Qy.From(New TFrom("Marca_Comercial_x_Cadena", "A", True))

            Qy.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            Qy.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            Qy.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Comercial_Id))

            If Qy.Open Then
                If Qy.RowCount > 0 Then
                    ExisteCadenaAsociada = True
                Else
                    ExisteCadenaAsociada = False
                End If

            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ExisteCadenaAsociada")
                _MsgError = Qy.MSG_Error
                ExisteCadenaAsociada = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ExisteCadenaAsociada")
            _MsgError = ex.Message
            ExisteCadenaAsociada = False
        End Try

    End Function

    ''' <summary>
    ''' Loads a row matching _Cols.Marca_Comercial_Id and _Cols.Cadena_Id. With no OrdenBy, if
    ''' several rows match (for example, one per Cliente_Id), which one Record_Load copies into
    ''' _Cols depends on the order the database returns.
    ''' </summary>
    Public Function ListKey_Cliente() As Boolean

        Dim Qy As WELVAVEX.AccesoDatos.TQuery

        Try
            Qy = New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Qy.Selected(New TField("A", "Marca_Comercial_x_Cadena_Id"))
            Qy.Selected(New TField("A", "Marca_Comercial_Id"))
            Qy.Selected(New TField("A", "Cadena_Id"))
            Qy.Selected(New TField("A", "Cliente_Id"))
            Qy.Selected(New TField("A", "Usuario_Id"))
            Qy.From(New TFrom("Marca_Comercial_x_Cadena", "A", True))
            Qy.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Comercial_Id))
            Qy.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Qy.Open Then
                If Qy.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Qy.Data)
                    Record_Load()
                    ListKey_Cliente = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey_Cliente = False
                End If
            Else
                ' A failed open is routed to the Catch block, so it is logged there and the method
                ' returns False.
                Throw New Exception(Qy.MSG_Error)
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey_Cliente")
            _MsgError = ex.Message
            ListKey_Cliente = False
        End Try

    End Function

    Protected Overrides Function GetNext_Identity() As Long

        Return 0

    End Function

    ''' <summary>
    ''' Copies only the first row of the first table in _Data into _Cols. It expects the column name
    ''' Marca_Comercial_x_Cadena_Id, which matches the results of ListKey and ListKey_Cliente but
    ''' not List, whose key column is aliased as Id.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Marca_Comercial_x_Cadena_Id")
            _Cols.Marca_Comercial_Id = .Item("Marca_Comercial_Id")
            _Cols.Cadena_Id = .Item("Cadena_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            ' Only Usuario_Id is guarded against NULL. A NULL becomes 0, so a row stored without a
            ' user loads with Usuario_Id = 0. The other columns are assigned directly.
            _Cols.Usuario_Id = IIf(IsDBNull(.Item("Usuario_Id")) = False, .Item("Usuario_Id"), 0)
        End With

    End Sub

End Class
