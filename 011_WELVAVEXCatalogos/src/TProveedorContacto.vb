' Maintains the supplier contacts stored in the Proveedor_Contacto table, each identified by the
' composite key Emp_Id, Prov_Id and Contacto_Id. Callers fill the record exposed by Col and then
' call Insert, Modify, Remove or ListKey, all of which read their key and values from that shared
' record. ListKey writes the matched row back into it through Record_Load. List fills the
' inherited data set for display, and Lista returns typed objects instead. Every public operation
' catches its own errors, logs them with Save_Msg, stores the text in _MsgError and returns False
' or Nothing rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TProveedorContacto
    Inherits TManagerTable
    ''' <summary>
    ''' The current record serves both as input (key and values for writes and lookups) and as
    ''' output (filled by ListKey, reset by List), so its contents depend on which call ran last.
    ''' </summary>
    Private _Cols As TRegProveedorContacto = New TRegProveedorContacto


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' Setting Col replaces the whole record instance, so later calls read from and write back into
    ''' the caller's object.
    ''' </summary>
    Public Property Col() As TRegProveedorContacto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegProveedorContacto)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Emp_Id and Prov_Id must already be set in Col, because the new Contacto_Id is numbered
    ''' within that company and supplier; any Contacto_Id the caller set is overwritten.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql As TInsert = New TInsert(_Transaccion.Conexion)

            ' The generated id is stored in the record before the insert runs, so the caller can
            ' read it afterwards. If GetNext_Identity throws on a failed query, the Catch below
            ' turns that into a False result.
            _Cols.Contacto_Id = Me.GetNext_Identity
            Sql.Table = "Proveedor_Contacto"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            Sql.Into("Contacto_Id", New TValue(_Cols.Contacto_Id))
            Sql.Into("Contacto_Nombre", New TValue(_Cols.Nombre))
            Sql.Into("Contacto_Puesto", New TValue(_Cols.Puesto))
            Sql.Into("Contacto_Email", New TValue(_Cols.Email))
            Sql.Into("Contacto_Celular", New TValue(_Cols.Celular))
            Sql.Into("Contacto_Fax", New TValue(_Cols.Fax))
            Sql.Into("Contacto_Telefono", New TValue(_Cols.Telefono))
            Sql.Into("Contacto_Ext", New TValue(_Cols.Ext))
            Sql.Into("Contacto_Fec_Actualizacion", New TValue(Now))

            If Sql.Execute() Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error)
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the descriptive columns and the timestamp are updated. The three key columns appear
    ''' only in the filter, so Modify cannot change a contact's key.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Sql As TUpdate = New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Proveedor_Contacto"
            Sql.SetValue("Contacto_Nombre", New TValue(_Cols.Nombre))
            Sql.SetValue("Contacto_Puesto", New TValue(_Cols.Puesto))
            Sql.SetValue("Contacto_Email", New TValue(_Cols.Email))
            Sql.SetValue("Contacto_Celular", New TValue(_Cols.Celular))
            Sql.SetValue("Contacto_Fax", New TValue(_Cols.Fax))
            Sql.SetValue("Contacto_Telefono", New TValue(_Cols.Telefono))
            Sql.SetValue("Contacto_Ext", New TValue(_Cols.Ext))
            Sql.SetValue("Contacto_Fec_Actualizacion", New TValue(Now))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            Sql.Where(New TField("Contacto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Contacto_Id))

            If Sql.Execute() Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single contact matched by all three key values taken from Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Sql As TDelete = New TDelete(_Transaccion.Conexion)

            Sql.Table = "Proveedor_Contacto"

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            Sql.Where(New TField("Contacto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Contacto_Id))

            If Sql.Execute() Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one contact by its full key and loads it into Col. The result is True only if at
    ''' least one row is returned. When no row matches, it returns False with "No hay datos" and
    ''' reinitialises Col; when the query itself fails, Col is left as it was.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Prov_Id"))
            Sql.Selected(New TField("A", "Contacto_Id"))
            Sql.Selected(New TField("A", "Contacto_Nombre"))
            Sql.Selected(New TField("A", "Contacto_Puesto"))
            Sql.Selected(New TField("A", "Contacto_Email"))
            Sql.Selected(New TField("A", "Contacto_Celular"))
            Sql.Selected(New TField("A", "Contacto_Fax"))
            Sql.Selected(New TField("A", "Contacto_Telefono"))
            Sql.Selected(New TField("A", "Contacto_Ext"))

            Sql.From(New TFrom("Proveedor_Contacto", "A", True))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            Sql.Where(New TField("Contacto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Contacto_Id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so this order relies on Clear leaving no
                    ' earlier table ahead of the one added next.
                    Me.Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a display list whose columns are aliased Id, Nombre, Puesto and Teléfono. The list is
    ''' always limited to Param.Empresa and Param.Proveedor. TipoFiltro Codigo adds an exact id
    ''' match, Nombre adds a Parecido match on the name, and any other value returns every contact
    ''' of the supplier.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Contacto_Id", "Id"))
            Sql.Selected(New TField("A", "Contacto_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Contacto_Puesto", "Puesto"))
            Sql.Selected(New TField("A", "Contacto_Telefono", "Teléfono"))

            Sql.From(New TFrom("Proveedor_Contacto", "A", True))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))

            If Param.TipoFiltro = TParam.Codigo Then
                Sql.Where(New TField("Contacto_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("Contacto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Sql.Open Then
                ' An empty result still returns True. For example, 0 rows gives _Eof = True and a
                ' True return, so callers must check _Eof to detect "nothing found".
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' Col is reset because a list result has no single current record.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the same filters as List but returns new record objects instead of filling _Data,
    ''' and leaves _Eof and Col untouched. Only Contacto_Id, Nombre, Puesto and Telefono are filled
    ''' in. On any failure it returns Nothing rather than an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegProveedorContacto)
        Try

            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)
            Dim Cols As List(Of TRegProveedorContacto) = New List(Of TRegProveedorContacto)

            Sql.Selected(New TField("A", "Contacto_Id", "Id"))
            Sql.Selected(New TField("A", "Contacto_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Contacto_Puesto", "Puesto"))
            Sql.Selected(New TField("A", "Contacto_Telefono", "Teléfono"))

            Sql.From(New TFrom("Proveedor_Contacto", "A", True))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))

            If Param.TipoFiltro = TParam.Codigo Then
                Sql.Where(New TField("Contacto_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("Contacto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Sql.Open Then
                ' The row lookups use the aliases given in Selected above, so renaming an alias
                ' there requires the same change here.
                Cols = (From A In Sql.Data.Rows
                        Select New TRegProveedorContacto With {
                        .Contacto_Id = A("Id"),
                        .Nombre = A("Nombre"),
                        .Puesto = A("Puesto"),
                        .Telefono = A("Teléfono")
                        }).ToList
            Else
                ' Throwing sends the query error to the Catch below, where it is logged and
                ' Nothing is returned.
                Throw New Exception(Sql.MSG_Error)
            End If

            Return Cols

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies only the first row of the first table into Col, even if the query returned more. Key
    ''' columns are assigned directly, while each text column that is DBNull becomes an empty
    ''' string.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Prov_Id = .Item("Prov_Id")
            _Cols.Contacto_Id = .Item("Contacto_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Contacto_Nombre")), .Item("Contacto_Nombre"), "")
            _Cols.Puesto = IIf(Not IsDBNull(.Item("Contacto_Puesto")), .Item("Contacto_Puesto"), "")
            _Cols.Email = IIf(Not IsDBNull(.Item("Contacto_Email")), .Item("Contacto_Email"), "")
            _Cols.Celular = IIf(Not IsDBNull(.Item("Contacto_Celular")), .Item("Contacto_Celular"), "")
            _Cols.Fax = IIf(Not IsDBNull(.Item("Contacto_Fax")), .Item("Contacto_Fax"), "")
            _Cols.Telefono = IIf(Not IsDBNull(.Item("Contacto_Telefono")), .Item("Contacto_Telefono"), "")
            _Cols.Ext = IIf(Not IsDBNull(.Item("Contacto_Ext")), .Item("Contacto_Ext"), "")
        End With
    End Sub

    ''' <summary>
    ''' Numbers contacts separately for each company and supplier as the current maximum plus one.
    ''' For example, existing ids 1, 2 and 7 give 8. This method has no Try block, so errors reach
    ''' the caller, and Insert is the caller that catches them.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)

        Sql.Selected(New TMax(New TField("A", "Contacto_id"), "Maximo"))
        Sql.From(New TFrom("Proveedor_Contacto", "A", True))
        Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

        If Sql.Open Then
            ' MAX over no rows yields NULL, so a supplier with no contacts gets 1. If the query
            ' cannot be opened, an exception carrying the query error is thrown.
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function
End Class
