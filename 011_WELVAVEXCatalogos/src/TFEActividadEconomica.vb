' Manages rows of the FE_Actividad_Economica table, which are keyed by company id and activity id,
' on top of the inherited TManagerTable state: the transaction connection, the _Data set, the _Eof
' flag and _MsgError. Insert and Modify write whatever values are currently held in Col. ListKey
' reads one row by key and copies it back into Col through Record_Load. List fills _Data with a
' filtered listing ordered by name and resets Col. Database failures are logged through Save_Msg,
' stored in _MsgError and returned as False, except in GetNext_Identity, which throws.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TFEActividadEconomica
    Inherits TManagerTable
    'Propiedades
    Private _Cols As New TRegFEActividadEconomica
    Public Property Col() As TRegFEActividadEconomica
        Get
            Return (_Cols)
        End Get
        Set(ByVal value As TRegFEActividadEconomica)
            _Cols = value
        End Set
    End Property
    'Heredando
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Only the three listed columns are written; Consecutivo is never supplied here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Instruccion As New TInsert(_Transaccion.Conexion)

            Instruccion.Table = "FE_Actividad_Economica"
            Instruccion.Into("Emp_id", New TValue(_Cols.Emp_id))
            Instruccion.Into("Actividad_Id", New TValue(_Cols.Actividad_Id))
            Instruccion.Into("Actividad_Nombre", New TValue(_Cols.Actividad_Nombre))

            If Instruccion.Execute() Then
                Return True
            Else
                Save_Msg(Me, Instruccion.MSG_Error, "Insert")
                _MsgError = Instruccion.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the name changes; Emp_id and Actividad_Id select the row, so editing either key in Col
    ''' targets a different row rather than renaming the key.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Instruccion As New TUpdate(_Transaccion.Conexion)
            Instruccion.Table = "FE_Actividad_Economica"
            Instruccion.SetValue("Actividad_Nombre", New TValue(_Cols.Actividad_Nombre))
            Instruccion.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Instruccion.Where(New TField("Actividad_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Actividad_Id))
            If Instruccion.Execute() Then
                Return True
            Else
                Save_Msg(Me, Instruccion.MSG_Error, "Modify")
                _MsgError = Instruccion.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Consecutivo"))
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Actividad_Id"))
                .Selected(New TField("A", "Actividad_Nombre"))
                .From(New TFrom("FE_Actividad_Economica", "A", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Actividad_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Actividad_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads Tables(0).Rows(0), so this lookup depends on the query
                        ' result being the first table in _Data.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' With no match, Col is reinitialized so values from an earlier load do
                        ' not linger, and False is returned.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Consecutivo", "Consecutivo"))
                .Selected(New TField("A", "Emp_id", "Emp_id"))
                ' The aliases ID and Nombre differ from the column names Record_Load reads, so
                ' code consuming List results must use these aliases.
                .Selected(New TField("A", "Actividad_Id", "ID"))
                .Selected(New TField("A", "Actividad_Nombre", "Nombre"))
                .From(New TFrom("FE_Actividad_Economica", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Nombre Then
                    ' This filter is applied only for name filtering, and it matches against the
                    ' activity name concatenated with the id, so text from either part can match.
                    .Where(New TField("A", "Actividad_Nombre + A.Actividad_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                .OrdenBy("A", "Actividad_Nombre", TipoOrden.Ascendente)
                If .Open Then
                    ' Unlike ListKey, an empty result still returns True; callers must check Eof
                    ' to tell an empty listing apart.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            ' IIf evaluates both branches, but the null check still picks the default, so a NULL
            ' Actividad_Nombre loads as "" and a NULL Consecutivo loads as 0.
            _Cols.Consecutivo = IIf(Not IsDBNull(.Item("Consecutivo")), .Item("Consecutivo"), 0)
            _Cols.Emp_id = IIf(Not IsDBNull(.Item("Emp_id")), .Item("Emp_id"), 0)
            _Cols.Actividad_Id = IIf(Not IsDBNull(.Item("Actividad_Id")), .Item("Actividad_Id"), "")
            _Cols.Actividad_Nombre = IIf(Not IsDBNull(.Item("Actividad_Nombre")), .Item("Actividad_Nombre"), "")
        End With
    End Sub
    ''' <summary>
    ''' Takes the highest Actividad_Id in the whole table, across all companies since there is no
    ''' Where, and adds one. For example, a maximum of 7 gives 8, and an empty table (MAX is NULL)
    ''' gives 1. A failed query throws instead of returning an error flag.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Instruccion As New TQuery(_Transaccion.Conexion)
        Instruccion.Selected(New TMax(New TField("A", "Actividad_Id"), "Maximo"))
        Instruccion.From(New TFrom("FE_Actividad_Economica", "A", True))
        If Instruccion.Open() Then
            If IsDBNull(Instruccion.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Instruccion.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Instruccion.MSG_Error)
        End If
    End Function
End Class
