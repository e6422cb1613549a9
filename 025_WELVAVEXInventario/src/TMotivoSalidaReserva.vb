' Reads and writes rows of the Importacion_Motivo_Salida_Almacen table, keyed by company and
' reason id, through query builder objects on the inherited transaction's connection. The current
' record lives in Col: Insert, Modify and Remove act on its fields, and ListKey fills it from one
' row through Record_Load. List leaves matching rows in the inherited data set and resets Col,
' while Lista returns the matches as a list of records. Failures are logged with Save_Msg and
' their text is kept in _MsgError, so callers check the Boolean result and then read the message.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TMotivoSalidaReserva
    Inherits TManagerTable

#Region "Declaraciones"

    ''' <summary>
    ''' The current record that every member method reads its key and values from. The constructor
    ''' creates it, so it is only Nothing if a caller assigns Nothing through Col.
    ''' </summary>
    Dim _Cols As TRegMotivoSalidaReserva

#End Region

#Region "Constructor"

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Col starts as a fresh record, so callers can fill its fields right after construction.
        _Cols = New TRegMotivoSalidaReserva
    End Sub

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Exposes the same instance the methods use, so setting it replaces the record that Insert,
    ''' Modify and Remove will act on.
    ''' </summary>
    Public Property Col() As TRegMotivoSalidaReserva
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegMotivoSalidaReserva)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Metodos Miembro"

    ''' <summary>
    ''' Runs on the transaction's connection without opening a transaction of its own, unlike
    ''' Remove. Emp_id must be set before calling, because the new id is computed per company.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim QIns As New TInsert(_Transaccion.Conexion)
            ' Any id already in Col is overwritten. For example, if company 5 has ids 1, 2 and 7,
            ' the new Motivo_id is 8, and a company with no rows gets 1. If that lookup throws,
            ' the Catch below logs the error and returns False.
            _Cols.Motivo_id = GetNext_Identity()
            QIns.Table = "Importacion_Motivo_Salida_Almacen"
            QIns.Into("Emp_Id", New TValue(_Cols.Emp_id))
            QIns.Into("Motivo_Id", New TValue(_Cols.Motivo_id))
            QIns.Into("Motivo_Nombre", New TValue(_Cols.Nombre))
            QIns.Into("Usuario_Crea", New TValue(_Cols.Usuario_Crea_id))
            QIns.Into("Motivo_Activo", New TValue(_Cols.Motivo_Activo))
            If QIns.Execute Then



                Return True

            Else
                ' Failed executions are logged with the method name as source, while caught
                ' exceptions use ex.Source.
                Call Save_Msg(Me, QIns.MSG_Error, "Insert")
                _MsgError = QIns.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row matched by both key fields inside its own transaction. A failed
    ''' Execute is turned into an exception so that the Catch path rolls the transaction back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim QDel As New TDelete(_Transaccion.Conexion)
            QDel.Table = "Importacion_Motivo_Salida_Almacen"
            QDel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            QDel.Where(New TField("Motivo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Motivo_id))
            If Not QDel.Execute Then
                Throw New Exception(QDel.MSG_Error)
            End If
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name and active flag are written. Emp_Id, Motivo_Id and Usuario_Crea keep their
    ''' stored values, and the row is located through the key held in Col.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim QUpd As New TUpdate(_Transaccion.Conexion)
            QUpd.Table = "Importacion_Motivo_Salida_Almacen"
            QUpd.SetValue("Motivo_Nombre", New TValue(_Cols.Nombre))
            QUpd.SetValue("Motivo_Activo", New TValue(_Cols.Motivo_Activo))

            QUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            QUpd.Where(New TField("Motivo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Motivo_id))

            If QUpd.Execute Then
                Return True
            Else
                Call Save_Msg(Me, QUpd.MSG_Error, "Modify")
                _MsgError = QUpd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the one row matching Col's company and id into the data set and then into Col. When
    ''' nothing matches, _Eof becomes True and Col is reset, which also clears the key fields, so a
    ''' caller must set them again before retrying.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim QSel As New TQuery(_Transaccion.Conexion)

            QSel.Selected(New TField("A", "Emp_Id"))
            QSel.Selected(New TField("A", "Motivo_Id"))
            QSel.Selected(New TField("A", "Motivo_Nombre"))
            QSel.Selected(New TField("A", "Motivo_Activo"))

            QSel.From(New TFrom("Importacion_Motivo_Salida_Almacen", "A", True))

            QSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            QSel.Where(New TField("A", "Motivo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Motivo_id))


            If QSel.Open Then
                If QSel.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0).Rows(0), and the RowCount check above guarantees
                    ' that at least one row exists.
                    _Data.Tables.Add(QSel.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, QSel.MSG_Error, "ListKey")
                _MsgError = QSel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always filters by company. TipoFiltro adds at most one more condition, and any other value
    ''' lists every reason of the company. Columns come back aliased as Id and Nombre.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim QSel As New TQuery(_Transaccion.Conexion)

            QSel.Selected(New TField("A", "Motivo_Id", "Id"))
            QSel.Selected(New TField("A", "Motivo_Nombre", "Nombre"))

            QSel.From(New TFrom("Importacion_Motivo_Salida_Almacen", "A", True))

            QSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Codigo Then
                QSel.Where(New TField("A", "Motivo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                QSel.Where(New TField("A", "Motivo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Activos Then
                QSel.Where(New TField("A", "Motivo_Activo"), OperadoresFiltros.Igual, New TValue(1))
            End If

            ' An empty result still returns True, so callers must test _Eof to tell whether any
            ' rows came back. Col is reset so that it does not look like one of the listed rows.
            If QSel.Open Then
                _Eof = QSel.RowCount <= 0
                Clear()
                _Data.Tables.Add(QSel.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Call Save_Msg(Me, QSel.MSG_Error, "List")
                _MsgError = QSel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the same filters as List, but builds records from the Id and Nombre columns instead
    ''' of touching _Data or _Eof. Only Motivo_id and Nombre are set on each record.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegMotivoSalidaReserva)
        Try
            Dim QSel As New TQuery(_Transaccion.Conexion)
            Dim MotivoList As List(Of TRegMotivoSalidaReserva) = New List(Of TRegMotivoSalidaReserva)()

            QSel.Selected(New TField("A", "Motivo_Id", "Id"))
            QSel.Selected(New TField("A", "Motivo_Nombre", "Nombre"))

            QSel.From(New TFrom("Importacion_Motivo_Salida_Almacen", "A", True))

            QSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Codigo Then
                QSel.Where(New TField("A", "Motivo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                QSel.Where(New TField("A", "Motivo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Activos Then
                QSel.Where(New TField("A", "Motivo_Activo"), OperadoresFiltros.Igual, New TValue(1))
            End If

            If QSel.Open Then
                MotivoList = (From DataRow In QSel.Data.Rows Select New TRegMotivoSalidaReserva With {.Motivo_id = DataRow("Id"), .Nombre = DataRow("Nombre")}).ToList()
            Else
                Throw New Exception(QSel.MSG_Error)

            End If
            Return MotivoList
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' On failure this returns Nothing rather than an empty list, so callers must check for
            ' Nothing before iterating.
            Return Nothing
        End Try
    End Function

#End Region


#Region "Metodos Privados"

    ''' <summary>
    ''' Asks for the largest Motivo_Id within Col's company. MAX over no rows yields DBNull, which
    ''' is mapped to 1. Exceptions are not caught here and propagate to Insert's Catch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim QSel As New TQuery(_Transaccion.Conexion)
        QSel.Selected(New TMax(New TField("A", "Motivo_Id"), "Maximo"))
        QSel.From(New TFrom("Importacion_Motivo_Salida_Almacen", "A", True))
        QSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

        If QSel.Open Then
            If IsDBNull(QSel.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return QSel.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises an error carrying the query message.
            Throw New Exception(QSel.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Resets Col, then copies the four columns that ListKey selects from the first row. The column
    ''' names must stay in step with that select list. Usuario_Crea is not read, so it keeps
    ''' whatever value Initialize gives it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_id = .Item("Emp_Id")
            _Cols.Motivo_id = .Item("Motivo_Id")
            _Cols.Nombre = .Item("Motivo_Nombre")
            _Cols.Motivo_Activo = .Item("Motivo_Activo")

        End With
    End Sub

#End Region

End Class
