' Keeps the Eco_Atributo table in step with a single in-memory record for one company, through the
' query builders of the data-access layer. Callers fill Col and then call Insert, Modify or
' Remove, or set Col.Id and call ListKey, which fills Col from the database through Record_Load.
' List and ExisteAtributoAsociadoArticulo read data without loading a current record. Every method
' reports failure by returning False, storing the text in _MsgError and logging it through
' Save_Msg, rather than by throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEcoAtributo : Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Propiedades"

    ''' <summary>
    ''' Record buffer shared by all the methods: the write methods read their values from it,
    ''' ListKey fills it, and List resets it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegEcoAtributo
    ''' <summary>
    ''' Setting this replaces the whole buffer, so later calls act on the new object's Id and
    ''' values.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegEcoAtributo
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegEcoAtributo)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Constructores"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Metodos Generador"

    ''' <summary>
    ''' Emp_Id is written only here; Modify never changes it. Fec_Actualizacion is stamped with the
    ''' local clock, not with a caller value.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim LocSQL As New TInsert(_Transaccion.Conexion)
            With LocSQL
                .Table = "Eco_Atributo"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Nombre", New TValue(_Cols.Nombre))
                .Into("Tipo", New TValue(_Cols.Tipo))
                .Into("Tipo_Orden", New TValue(_Cols.Tipo_Orden))
                .Into("Fec_Actualizacion", New TValue(Now()))
                ' The identity is read on the same connection right after the insert, so _Cols.Id
                ' afterwards names the new row and Modify or Remove can follow without a reload.
                If .Execute Then
                    'Asignamos el Identity 
                    Dim _SqlId As New TQuery(_Transaccion.Conexion)
                    _SqlId.Selected(New TField("@@IDENTITY"))
                    If _SqlId.Open Then
                        ' @@IDENTITY returns the last identity this connection generated. If this
                        ' query fails, Id keeps its previous value while Insert still returns True.
                        _Cols.Id = _SqlId.Data.Rows(0).Item(0)
                    End If
                    Return True
                Else
                    Save_Msg(Me, LocSQL.MSG_Error, "Insert")
                    _MsgError = LocSQL.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The single row is located by _Cols.Id, so the buffer must hold a loaded or inserted Id. If
    ''' no row matches, the outcome depends on what TUpdate.Execute reports for zero affected rows.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim LocSQL As New TUpdate(_Transaccion.Conexion)
            With LocSQL
                .Table = "Eco_Atributo"
                .SetValue("Nombre", New TValue(_Cols.Nombre))
                .SetValue("Tipo", New TValue(_Cols.Tipo))
                .SetValue("Tipo_Orden", New TValue(_Cols.Tipo_Orden))
                .SetValue("Fec_Actualizacion", New TValue(Now()))
                .Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, LocSQL.MSG_Error, "Modify")
                    _MsgError = LocSQL.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Detail rows for the attribute are deleted before the attribute row, so no
    ''' Eco_Atributo_Detalle row is left pointing at a deleted Atributo_Id. If the second delete
    ''' fails, the first has already run on the same transaction's connection.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim LocSQL As New TDelete(_Transaccion.Conexion)
            With LocSQL
                .Table = "Eco_Atributo_Detalle"
                .Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If .Execute Then
                    ' Clear resets the builder so the second delete does not carry over the first
                    ' table and its filter. The Where is then added again for the new table.
                    .Clear()
                    .Table = "Eco_Atributo"
                    .Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                    If .Execute Then
                        Return True
                    Else
                        Save_Msg(Me, LocSQL.MSG_Error, "Remove")
                        _MsgError = LocSQL.MSG_Error
                        Return False
                    End If
                Else
                    Save_Msg(Me, LocSQL.MSG_Error, "Remove")
                    _MsgError = LocSQL.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the first returned row is loaded. With no rows, it returns False, sets _Eof and resets
    ''' the buffer, so stale values from an earlier record do not remain.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim LocSQL As New TQuery(_Transaccion.Conexion)
            With LocSQL
                .Selected(New TField("A", "Atributo_Id"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Nombre"))
                .Selected(New TField("A", "Tipo"))
                .Selected(New TField("A", "Tipo_Orden"))
                .From(New TFrom("Eco_Atributo", "A", True))
                .Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(LocSQL.Data)
                        ' Record_Load reads row 0 of table 0, so it may only run after the
                        ' RowCount check and after Clear has left the new result as the first
                        ' table.
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, LocSQL.MSG_Error, "ListKey")
                    _MsgError = LocSQL.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Results are always limited to Param.Empresa. A TipoFiltro of Nombre adds a Parecido match on
    ''' the name, Id adds an exact Atributo_Id match, and any other value adds no further filter.
    ''' Rows come back ordered by Nombre ascending.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            'Case para traducir valores en la consulta
            Dim _CaseTipo As New TCase(New TField("A", "Tipo"), New TValue(""), "Tipo")
            _CaseTipo.AddWhen(New TValue("SE"), New TValue("Selección"))
            _CaseTipo.AddWhen(New TValue("TE"), New TValue("Texto"))

            Dim LocSQL As New TQuery(_Transaccion.Conexion)
            With LocSQL
                .Selected(New TField("A", "Atributo_Id", "Id"))                 '1
                .Selected(New TField("A", "Nombre", "Nombre"))                  '2
                .Selected(_CaseTipo)                                            '3
                .From(New TFrom("Eco_Atributo", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                Select Case Param.TipoFiltro
                    Case TParam.Nombre
                        .Where(New TField("A", "Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                    Case TParam.Id
                        .Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End Select
                .OrdenBy(New TField("A", "Nombre"), TipoOrden.Ascendente)
                If .Open Then
                    ' An empty result still returns True. Callers tell it apart through _Eof,
                    ' which is True when RowCount is 0.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(LocSQL.Data)
                    _MsgError = ""
                    ' The buffer is reset because the listed rows are only for display and leave
                    ' no current record.
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, LocSQL.MSG_Error, "List")
                    _MsgError = LocSQL.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Metodos Personalizados"
    ''' <summary>
    ''' Returns True when at least one Eco_Articulo_Atributo row uses the current _Cols.Id. False
    ''' covers both "not used" and a failed query, so only _MsgError tells the two apart.
    ''' </summary>
    Public Function ExisteAtributoAsociadoArticulo() As Boolean
        Try
            Dim LocSQL As New TQuery(_Transaccion.Conexion)
            With LocSQL
                .Selected(New TField("A", "Atributo_Id"))
                .From(New TFrom("Eco_Articulo_Atributo", "A", True))
                .Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If .Open Then
                    If .RowCount > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, LocSQL.MSG_Error, "ExisteAtributoAsociadoArticulo")
                    _MsgError = LocSQL.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region


#Region "Metodos Heredados"
    ''' <summary>
    ''' Returns 0; Insert gets the new key from the database's identity value instead of from this
    ''' method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Starts from Initialize so no field keeps a value from an earlier record. Null text columns
    ''' become "", while Atributo_Id and Emp_Id are assigned as read.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Atributo_Id")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Nombre")), .Item("Nombre"), "")
            _Cols.Tipo = IIf(Not IsDBNull(.Item("Tipo")), .Item("Tipo"), "")
            _Cols.Tipo_Orden = IIf(Not IsDBNull(.Item("Tipo_Orden")), .Item("Tipo_Orden"), "")
        End With
    End Sub
#End Region


End Class
