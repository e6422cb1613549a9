' Loads one Pais_Servicio row by its Id into a typed register. ListKey queries six columns
' filtered on _Cols.Pais_Id. When at least one row returns, it puts the result into the inherited
' _Data set and calls Record_Load, which copies that row's values back into _Cols. Callers set
' Col.Pais_Id, call ListKey, then read Col.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TPaisServicio
    Inherits TManagerTable

    ''' <summary>
    ''' Holds both the key that ListKey filters on and the values that Record_Load fills, so
    ''' replacing it through Col drops any loaded values.
    ''' </summary>
    Private _Cols As New TRegPaisServicio
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegPaisServicio
        Get
            Return _Cols
        End Get
        Set(value As TRegPaisServicio)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim qTable As TQuery = New TQuery(_Transaccion.Conexion)
            qTable.Selected(New TField("Pais_Id"))
            qTable.Selected(New TField("Pais_Nombre"))
            qTable.Selected(New TField("Pais_Codigo"))
            qTable.Selected(New TField("Pais_Cordenadas"))
            qTable.Selected(New TField("Pais_Latitud_Default"))
            qTable.Selected(New TField("Pais_Longitud_Default"))
            qTable.From(New TFrom("Pais_Servicio", True))
            ' The filter reads _Cols.Pais_Id, so it must be set before ListKey runs.
            qTable.Where(New TField("Pais_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pais_Id))
            If qTable.Open Then
                If qTable.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0), so this result has to be the first table in
                    ' _Data.
                    _Data.Tables.Add(qTable.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' On no match, _Cols becomes an empty register, so the caller's Id is lost and
                    ' must be set again before retrying.
                    _Cols = New TRegPaisServicio
                    Return False
                End If
            Else
                ' A failed open logs the query error under "ListKey" and leaves _Eof and _Cols as
                ' they were.
                Metodos.Save_Msg(Me, qTable.MSG_Error, "ListKey")
                _MsgError = qTable.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Throw New NotImplementedException()
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException()
    End Function

    Protected Overrides Sub Record_Load()
        ' Only the first row is copied, and any further rows are ignored.
        With _Data.Tables(0).Rows(0)
            _Cols.Pais_Codigo = .Item("Pais_Codigo")
            ' The column is read as Pais_Cordenadas, matching the name selected in ListKey, into
            ' the property Pais_Coordenadas.
            _Cols.Pais_Coordenadas = .Item("Pais_Cordenadas")
            _Cols.Pais_Id = .Item("Pais_Id")
            _Cols.Pais_Latitud_Default = .Item("Pais_Latitud_Default")
            _Cols.Pais_Longitud_Default = .Item("Pais_Longitud_Default")
            _Cols.Pais_Nombre = .Item("Pais_Nombre")

        End With
    End Sub

End Class
