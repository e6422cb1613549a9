' Writes and reads rows of the Taller_Cliente table through the connection of the inherited
' _Transaccion, using the single record in Col as both input and output. Insert, Modify and Remove
' each build one statement from Col and key every change on the pair Emp_Id plus Cliente_Id.
' Before inserting, Insert asks GetNext_Identity for a new Cliente_Id. ListKey fetches one record
' by that key into _Data and copies it back into Col through Record_Load, while List fills _Data
' with a filtered, relabelled result set and resets Col. Each public operation reports failure by
' returning False after storing the message in _MsgError and passing it to Save_Msg, rather than
' raising.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Public Class TTallerCliente
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by every operation. Callers fill it before Insert, Modify, Remove or
    ''' ListKey, and Insert and ListKey write values back into it.
    ''' </summary>
    Dim _Cols As TRegTallerCliente = New TRegTallerCliente

    ''' <summary>
    ''' Hands out the record object itself, so setting fields through Col changes what the next
    ''' statement writes. Assigning a new object replaces the record entirely.
    ''' </summary>
    Public Property Col() As TRegTallerCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTallerCliente)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The connection goes to the base class; every statement below uses Me._Transaccion.Conexion
    ''' rather than this parameter.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Métodos Generales"
#Region "Insert"
    ''' <summary>
    ''' Adds Col as a new row and returns True on success. Emp_Id must be set before the call
    ''' because the new Cliente_Id is numbered within that company.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            Dim iStm As TInsert = New TInsert(Me._Transaccion.Conexion)
            ' Overwrites any Cliente_Id the caller set, so after a successful insert Col carries
            ' the generated value. If the MAX query fails, GetNext_Identity throws and the Catch
            ' below turns that into a False result.
            _Cols.Cliente_Id = GetNext_Identity()
            With iStm
                .Table = "Taller_Cliente"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
                .Into("Cliente_Id_Ldcom", New TValue(_Cols.Cliente_Id_Ldcom))
                .Into("Cliente_Nombre", New TValue(_Cols.Nombre))
                .Into("Cliente_Telefono_Casa", New TValue(_Cols.Telefono_Casa))
                .Into("Cliente_Telefono_Celular", New TValue(_Cols.Telefono_Celular))
                .Into("Cliente_Telefono_Fax", New TValue(_Cols.Telefono_Fax))
                .Into("Cliente_Telefono_Oficina", New TValue(_Cols.Telefono_Oficina))
                .Into("Cliente_Email", New TValue(_Cols.Email))
                ' The update stamp is always the current local time. Any Fec_Actualizacion value
                ' in Col is ignored here and in Modify.
                .Into("Cliente_Fec_Actualizacion", New TValue(Now))
                .Into("Cliente_Direccion", New TValue(_Cols.Direccion))
                .Into("Cliente_Ruta", New TValue(_Cols.Ruta))
            End With
            ' A failed Execute and a thrown exception end the same way: the message is logged
            ' under the operation name, copied to _MsgError, and False is returned.
            If iStm.Execute Then
                Return True
            Else
                Save_Msg(Me, iStm.MSG_Error, "Insert")
                _MsgError = iStm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "Modify"
    ''' <summary>
    ''' Updates the row identified by Col's Emp_Id and Cliente_Id. The key columns appear only in
    ''' the Where clause, so this never changes a client's company or id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim uStm As TUpdate = New TUpdate(Me._Transaccion.Conexion)
            With uStm
                .Table() = "Taller_Cliente"
                .SetValue("Cliente_Id_Ldcom", New TValue(_Cols.Cliente_Id_Ldcom))
                .SetValue("Cliente_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Cliente_Telefono_Casa", New TValue(_Cols.Telefono_Casa))
                .SetValue("Cliente_Telefono_Celular", New TValue(_Cols.Telefono_Celular))
                .SetValue("Cliente_Telefono_Fax", New TValue(_Cols.Telefono_Fax))
                .SetValue("Cliente_Telefono_Oficina", New TValue(_Cols.Telefono_Oficina))
                .SetValue("Cliente_Email", New TValue(_Cols.Email))
                .SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                .SetValue("Cliente_Direccion", New TValue(_Cols.Direccion))
                .SetValue("Cliente_Ruta", New TValue(_Cols.Ruta))
                ' Both conditions are needed because Cliente_Id is numbered per Emp_Id by
                ' GetNext_Identity. Failures here are logged under "Update", not "Modify".
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            End With
            If uStm.Execute Then
                Return True
            Else
                Save_Msg(Me, uStm.MSG_Error, "Update")
                _MsgError = uStm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Remove"
    ''' <summary>
    ''' Deletes the single row matching Col's composite key and leaves Col itself unchanged.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            Dim dStm As TDelete = New TDelete(Me._Transaccion.Conexion)
            With dStm
                .Table = "Taller_Cliente"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            End With
            If dStm.Execute Then
                Return True
            Else
                Save_Msg(Me, dStm.MSG_Error, "Remove")
                _MsgError = dStm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "List Key"
    ''' <summary>
    ''' Loads the full row for Col's Emp_Id and Cliente_Id, then returns True and refreshes Col when
    ''' it is found. When no row matches, it sets _Eof, puts "No hay datos" in _MsgError, resets Col
    ''' and returns False. Only _Eof separates that case from a query error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim qListKey As TQuery

        Try
            qListKey = New TQuery(Me._Transaccion.Conexion)
            With qListKey
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Cliente_Id_Ldcom"))
                .Selected(New TField("A", "Cliente_Nombre"))
                .Selected(New TField("A", "Cliente_Telefono_Casa"))
                .Selected(New TField("A", "Cliente_Telefono_Celular"))
                .Selected(New TField("A", "Cliente_Telefono_Fax"))
                .Selected(New TField("A", "Cliente_Telefono_Oficina"))
                .Selected(New TField("A", "Cliente_Email"))
                .Selected(New TField("A", "Cliente_Fec_Actualizacion"))
                .Selected(New TField("A", "Cliente_Direccion"))
                .Selected(New TField("A", "Cliente_Ruta"))
                .From(New TFrom("Taller_Cliente", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            End With
            If qListKey.Open Then
                If qListKey.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add so the fetched table is the first one, which is
                    ' the table Record_Load reads row 0 from.
                    Me.Clear()
                    Me._Data.Tables.Add(qListKey.Data)
                    Me.Record_Load()
                    Return True
                Else
                    ' No existe datos
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, qListKey.MSG_Error, "ListKey")
                _MsgError = qListKey.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "List"
    ''' <summary>
    ''' Fills _Data with one company's clients, renaming the columns (Id, Nombre, Teléfono and so
    ''' on). Unlike ListKey, an empty result still returns True; _Eof signals that nothing matched,
    ''' and Col is reset rather than loaded.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Dim qListar As TQuery

        Try

            qListar = New TQuery(Me._Transaccion.Conexion)
            With qListar
                .Selected(New TField("A", "Cliente_Id", "Id"))
                .Selected(New TField("A", "Cliente_Nombre", "Nombre"))
                .Selected(New TField("A", "Cliente_Telefono_Casa", "Teléfono"))
                .Selected(New TField("A", "Cliente_Telefono_Celular", "Celular"))
                .Selected(New TField("A", "Cliente_Telefono_Fax", "Fax"))
                .Selected(New TField("A", "Cliente_Telefono_Oficina", "Oficina"))
                .Selected(New TField("A", "Cliente_Email", "Email"))
                .From(New TFrom("Taller_Cliente", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                ' Only TParam.Id and TParam.Nombre add a second condition; any other TipoFiltro
                ' lists every client of Param.Empresa. A Nombre filter passes the name through
                ' TConjunto with the Parecido operator instead of an equality test.
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

            End With
            If qListar.Open Then
                _Eof = (qListar.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(qListar.Data)
                _MsgError = ""
                ' Clearing Col keeps it from holding a record from an earlier ListKey while _Data
                ' now holds the list.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qListar.MSG_Error, "List")
                _MsgError = qListar.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Record_Load"
    ''' <summary>
    ''' Copies row 0 of the first table in _Data into Col, using the raw column names that ListKey
    ''' selects. List's aliased columns do not match these names. Each value is cast directly, so a
    ''' NULL in any column raises an exception, which ListKey's Catch reports as a failure.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CType(.Item("Emp_Id"), Integer)
            _Cols.Cliente_Id = CType(.Item("Cliente_Id"), Long)
            _Cols.Cliente_Id_Ldcom = CType(.Item("Cliente_Id_Ldcom"), Long)
            _Cols.Nombre = CType(.Item("Cliente_Nombre"), String)
            _Cols.Telefono_Casa = CType(.Item("Cliente_Telefono_Casa"), String)
            _Cols.Telefono_Celular = CType(.Item("Cliente_Telefono_Celular"), String)
            _Cols.Telefono_Fax = CType(.Item("Cliente_Telefono_Fax"), String)
            _Cols.Telefono_Oficina = CType(.Item("Cliente_Telefono_Oficina"), String)
            _Cols.Email = CType(.Item("Cliente_Email"), String)
            _Cols.Fec_Actualizacion = CType(.Item("Cliente_Fec_Actualizacion"), Date)
            _Cols.Direccion = CType(.Item("Cliente_Direccion"), String)
            _Cols.Ruta = CType(.Item("Cliente_Ruta"), Integer)
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Returns the next Cliente_Id for Col's Emp_Id as the current maximum plus one. For example, a
    ''' company whose highest id is 41 gets 42, and a company with no rows gets 1. Unlike the public
    ''' methods, it throws on query failure instead of returning a flag.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qValor As TQuery

        qValor = New TQuery(Me._Transaccion.Conexion)
        With qValor
            .Selected(New TMax(New TField("A", "Cliente_Id"), "Maximo"))
            .From(New TFrom("Taller_Cliente", "A"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        End With
        If qValor.Open Then
            ' MAX over no rows still yields one row, holding NULL. That is why the empty case is
            ' detected with IsDBNull rather than RowCount.
            If IsDBNull(qValor.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return qValor.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(qValor.MSG_Error)
        End If
    End Function

#End Region

End Class
