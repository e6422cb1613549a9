' Keeps delivery subzonas in table Exp_Subzona_Entrega, keyed by Emp_id, Zona_id and Subzona_id,
' through the inherited table-manager methods. Insert, Modify and Remove build their statements
' from the record held in Col, while ListKey fills Col from one stored row through Record_Load.
' List fills the inherited data set with an ID and Nombre listing for one company and zone. Every
' statement runs on the connection of the inherited _Transaccion. Failures return False and leave
' the reason in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TSubzona_Entrega
    Inherits TManagerTable

    ''' <summary>
    ''' Current record, shared by all methods: Insert, Modify and Remove read their values and key
    ''' from it, and ListKey and Record_Load write into it.
    ''' </summary>
    Private _Cols As TRegSubzona_Entrega = New TRegSubzona_Entrega
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegSubzona_Entrega
        Get
            Return _Cols
        End Get
        Set
            _Cols = Value
        End Set
    End Property
    ' Insert
    Public Overrides Function Insert() As Boolean
        ' The insert object is built before the Try, so an exception from its constructor reaches
        ' the caller instead of becoming False.
        Dim Insertar As New AccesoDatos.TInsert(_Transaccion.Conexion)
        Try
            With Insertar
                .Table = "Exp_Subzona_Entrega"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Zona_id", New TValue(_Cols.Zona_id))
                ' The new id is the highest Subzona_id of the same Emp_id and Zona_id plus one, so
                ' with ids 1, 2 and 5 it becomes 6. It is not written back into _Cols. If
                ' GetNext_Identity throws, the Catch below turns that into False.
                .Into("Subzona_id", New TValue(GetNext_Identity))
                .Into("Subzona_Nombre", New TValue(_Cols.Nombre))
                If .Execute Then
                    Return True
                End If
                _MsgError = Insertar.MSG_Error
                Return False
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ' Modify
    Public Overrides Function Modify() As Boolean
        Try
            Dim Modificar As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            With Modificar
                .Table = "Exp_Subzona_Entrega"
                ' Only the name is updated; the three key columns in the Where clauses pick the
                ' single row to change.
                .SetValue("Subzona_Nombre", New TValue(_Cols.Nombre))
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("Zona_id"), , New TValue(_Cols.Zona_id))
                .Where(New TField("Subzona_id"), , New TValue(_Cols.Subzona_id))
                If .Execute Then
                    Return True
                End If
                _MsgError = Modificar.MSG_Error
                Return False
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ' Remove
    Public Overrides Function Remove() As Boolean
        Try
            ' The delete matches all three key columns, so it only targets the one subzona of that
            ' company and zone.
            Dim Eliminar As New AccesoDatos.TDelete(_Transaccion.Conexion)
            With Eliminar
                .Table = "Exp_Subzona_Entrega"
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("Zona_id"), , New TValue(_Cols.Zona_id))
                .Where(New TField("Subzona_id"), , New TValue(_Cols.Subzona_id))
                If .Execute Then
                    Return True
                End If
                _MsgError = Eliminar.MSG_Error
                Return False
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exact-key lookup. Col must already hold Emp_id, Zona_id and Subzona_id before the call.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Consulta As New TQuery(_Transaccion.Conexion)
        Try
            With Consulta
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Zona_id"))
                .Selected(New TField("A", "Subzona_id"))
                .Selected(New TField("A", "Subzona_Nombre"))
                .From(New TFrom("Exp_Subzona_Entrega", "A"))
                .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Zona_id"), , New TValue(_Cols.Zona_id))
                .Where(New TField("A", "Subzona_id"), , New TValue(_Cols.Subzona_id))
                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Clear()
                        Me._Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' An empty result counts as failure: Eof is set, Col is reset and False is
                        ' returned, while the previous data set is left in place.
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param.Categoria is used as the zone id. The columns are renamed ID and Nombre, so
    ''' Record_Load cannot read these rows. A filter type other than ByID or ByNombres lists every
    ''' subzona of the company and zone.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            With Consulta
                .Selected(New TField("A", "Subzona_id", "ID"))
                .Selected(New TField("A", "Subzona_Nombre", "Nombre"))
                .From(New TFrom("Exp_Subzona_Entrega", "A"))
                .Where(New TField("A", "Emp_id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Zona_id"), , New TValue(Param.Categoria))
                If Param.TipoFiltro = TParam.ByID Then
                    .Where(New TField("A", "Subzona_id"), , New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.ByNombres Then
                    .Where(New TField("A", "Subzona_Nombre"), OperadoresFiltros.Igual, New TConjunto(Param.Nombre))
                End If
                .OrdenBy(New TField("A", "Subzona_Nombre"), TipoOrden.Ascendente)
                If .Open Then
                    ' An empty listing still returns True, with Eof set to True and Col cleared.
                    Me._Eof = If(.RowCount <= 0, True, False)
                    Clear()
                    Me._Data.Tables.Add(.Data)
                    Me._MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the first row of the first table, so the data must come from ListKey with its original
    ''' column names. A null name becomes an empty string.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Zona_id = .Item("Zona_id")
            _Cols.Subzona_id = .Item("Subzona_id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Subzona_Nombre")), .Item("Subzona_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' Has no Try of its own. A failed query throws, and Insert catches that.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Consulta As New TQuery(_Transaccion.Conexion)
        With Consulta
            .Selected(New TMax(New TField("A", "SubZona_id"), "Maximo"))
            .From(New TFrom("Exp_Subzona_Entrega", "A"))
            .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
            .Where(New TField("A", "Zona_id"), , New TValue(_Cols.Zona_id))
            If .Open Then
                ' MAX returns null when the company and zone have no subzonas yet, so numbering
                ' starts at 1.
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

End Class
