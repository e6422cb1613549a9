' Keeps rows of Factura_Observacion_Columna, which are named columns numbered within each
' Observ_Id, using the same TManagerTable flow as the file table. The caller fills Col, Insert
' assigns the next Observ_Columna_Id, ListKey loads one row into Col through Record_Load, and List
' fills _Data with the columns of one observation. All statements use _Transaccion's connection,
' and errors are logged with Save_Msg, stored in _MsgError and returned as False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TFacturaObservacionColumna
    Inherits TManagerTable
    ''' <summary>
    ''' _Cols supplies Observ_Id to every statement; Insert assigns Observ_Columna_Id, and the
    ''' caller must set it before Modify and ListKey.
    ''' </summary>
    Private _Cols As New TRegFacturaObservacionColumna()


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region " Propiedades "
    Public Property Col() As TRegFacturaObservacionColumna
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegFacturaObservacionColumna)
            _Cols = value
        End Set
    End Property
#End Region

#Region " ManagerTable "
    ''' <summary>
    ''' Adds Col as a new column of its observation. Observ_Columna_Id is overwritten by
    ''' GetNext_Identity, so after success Col holds the assigned id; for example, an observation
    ''' with ids 1 and 2 gets 3.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New TInsert(_Transaccion.Conexion)

            _Cols.Observ_Columna_Id = CInt(GetNext_Identity())

            Ins.Table = "Factura_Observacion_Columna"
            Ins.Into("Observ_Id", New TValue(_Cols.Observ_Id))
            Ins.Into("Observ_Columna_Id", New TValue(_Cols.Observ_Columna_Id))
            Ins.Into("Observ_Columna_Nombre", New TValue(_Cols.Observ_Columna_Nombre))
            Ins.Into("Observ_Columna_Fec_Actualizacion", New TValue(Now))

            If Ins.Execute Then
                Return (True)
            Else
                Call Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Only the name and the update time change; the row is found by Observ_Id and
    ''' Observ_Columna_Id, which stay fixed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Modify_ As New TUpdate(_Transaccion.Conexion)
            Modify_.Table = "Factura_Observacion_Columna"
            Modify_.SetValue("Observ_Columna_Nombre", New TValue(_Cols.Observ_Columna_Nombre))
            Modify_.SetValue("Observ_Columna_Fec_Actualizacion", New TValue(Now))

            Modify_.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))
            Modify_.Where(New TField("Observ_Columna_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Columna_Id))

            If Modify_.Execute Then
                Return (True)
            Else
                Call Save_Msg(Me, Modify_.MSG_Error, "Modify")
                _MsgError = Modify_.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' The filter uses Observ_Id alone, so one call deletes every column of the observation and not
    ''' only the one in Observ_Columna_Id; for example, with columns 1, 2 and 3, all three rows go.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)
            Sql.Table = "Factura_Observacion_Columna"
            Sql.Where(New TField("Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))

            If Sql.Execute Then
                Return (True)
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Loads one column by both key fields. With no match, it blanks Col, sets _Eof and "No hay
    ''' datos", and returns False, just as a failed query does.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Observ_Id"))
            Sql.Selected(New TField("A", "Observ_Columna_Id"))
            Sql.Selected(New TField("A", "Observ_Columna_Nombre"))

            Sql.From(New TFrom("Factura_Observacion_Columna", "A", True))
            Sql.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))
            Sql.Where(New TField("A", "Observ_Columna_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Columna_Id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Call Clear()
                    _Data.Tables.Add(Sql.Data)
                    Call Record_Load()
                    Return (True)
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return (False)
                End If
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Loads the columns of the observation in Param.Observacion into _Data under the aliases Id
    ''' and Nombre. An empty result still returns True with _Eof set, and Col is reset rather than
    ''' loaded.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Dim Tabla As String = "Vacio"

            ' Agregando los campos que se van a utilizar
            Sql.Clear()

            Sql.Selected(New TField("A", "Observ_Columna_Id", "Id"))
            Sql.Selected(New TField("A", "Observ_Columna_Nombre", "Nombre"))

            Sql.From(New TFrom("Factura_Observacion_Columna", "A", True))
            Sql.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(Param.Observacion))

            If Sql.Open Then
                _Eof = (Sql.RowCount <= 0)
                Call Clear()
                _Data.Tables.Add(Sql.Data)
                _Data.DataSetName = Tabla
                _MsgError = ""
                _Cols.Initialize()

                Return (True)
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return (False)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function
#End Region


#Region "Funciones Privadas"
    ''' <summary>
    ''' Copies the first row that ListKey placed in _Data into Col; a null name becomes an empty
    ''' string, while the two ids are read as stored.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim rw As DataRow

        _Cols.Initialize()

        rw = _Data.Tables(0).Rows(0)

        _Cols.Observ_Id = rw("Observ_Id")
        _Cols.Observ_Columna_Id = rw("Observ_Columna_Id")

        _Cols.Observ_Columna_Nombre = IIf(Not IsDBNull(rw("Observ_Columna_Nombre")), rw("Observ_Columna_Nombre"), "")

        rw = Nothing
    End Sub

    ''' <summary>
    ''' The next Observ_Columna_Id is the note's highest id plus one, e.g. ids 1 and 3 give 4. A
    ''' note with no columns gives 1; a query that does not open throws its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Observ_Columna_Id"), "Maximo"))
        Sql.From(New TFrom("Factura_Observacion_Columna", "A", True))

        ' Counting within each Observ_Id restarts the numbering at 1 for every observation.
        Sql.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Observ_Id))

        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0)("Maximo")) Then
                Return (1)
            Else
                Return (Sql.Data.Rows(0)("Maximo") + 1)
            End If
        End If

        ' Reached only when the query fails; Insert's catch reports it and returns False before
        ' any row is written.
        Throw New Exception(Sql.MSG_Error)
    End Function
#End Region

End Class
