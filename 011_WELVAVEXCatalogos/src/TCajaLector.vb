' Maps rows of the Caja_Lector table, keyed by Emp_Id, Suc_Id and Caja_Id, to and from the
' TRegCajaLector record exposed by Col. It builds insert, update, delete and select statements on
' the inherited transaction's connection. Callers set the key in Col before calling Insert,
' Modify, Remove or ListKey. ListKey loads the matching row into the inherited data set and copies
' it back into Col through Record_Load, while List fills the data set with an Id/Nombre pair per
' row and then resets Col. On failure these methods return False, log the message with Save_Msg
' and keep it in _MsgError, and Remove also records the executed delete through a separate
' TBitacoraSQL object.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL


Public Class TCajaLector
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record: Insert, Modify, Remove and ListKey read their key and values from it,
    ''' Record_Load overwrites it, and it is reset by Initialize after List or when ListKey finds no
    ''' row.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegCajaLector
    ''' <summary>
    ''' Used only by Remove, which sets its Concepto to this class's name and saves one entry per
    ''' successful delete.
    ''' </summary>
    Dim _Bitacora As New LD.BITACORASQL.TBitacoraSQL
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The three key fields of the record set here decide which row Insert creates and which row
    ''' Modify, Remove and ListKey target.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegCajaLector
        Get
            Return (Me._Cols)
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegCajaLector)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the caller-supplied composite key together with every reader setting, so the key must
    ''' be unique before calling; a failed Execute is logged with "Insert" as the source.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            Ins.Table = "Caja_Lector"

            Ins.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            Ins.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
            Ins.Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_Id))
            Ins.Into("Lector_Puerto", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Puerto))
            Ins.Into("Lector_BitsXSegundo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.BitsXSegundo))
            Ins.Into("Lector_BitDato", New WELVAVEX.AccesoDatos.TValue(Me._Cols.BitDato))
            Ins.Into("Lector_Paridad", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Paridad))
            Ins.Into("Lector_ParadaBit", New WELVAVEX.AccesoDatos.TValue(Me._Cols.ParadaBit))
            Ins.Into("Lector_ControlFujo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.ControlFujo))
            Ins.Into("Lector_InicioCodigo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.InicioCodigo))
            Ins.Into("Lector_FinalCodigo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.FinalCodigo))
            Ins.Into("Lector_CodigoPeso", New WELVAVEX.AccesoDatos.TValue(Me._Cols.CodigoPeso))
            Ins.Into("Lector_InicioPeso", New WELVAVEX.AccesoDatos.TValue(Me._Cols.InicioPeso))
            Ins.Into("Lector_FinalPeso", New WELVAVEX.AccesoDatos.TValue(Me._Cols.FinalPeso))
            ' The update stamp is the local clock of the machine running this code at the moment
            ' of the call, not a database time.
            Ins.Into("Caja_Lector_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            If Ins.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the reader settings and the update stamp are in the SET list; the key columns are not,
    ''' so Modify cannot move a setting to another box.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            Update.Table = "Caja_Lector"

            Update.SetValue("Lector_Puerto", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Puerto))
            Update.SetValue("Lector_BitsXSegundo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.BitsXSegundo))
            Update.SetValue("Lector_BitDato", New WELVAVEX.AccesoDatos.TValue(Me._Cols.BitDato))
            Update.SetValue("Lector_Paridad", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Paridad))
            Update.SetValue("Lector_ParadaBit", New WELVAVEX.AccesoDatos.TValue(Me._Cols.ParadaBit))
            Update.SetValue("Lector_ControlFujo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.ControlFujo))
            Update.SetValue("Lector_InicioCodigo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.InicioCodigo))
            Update.SetValue("Lector_FinalCodigo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.FinalCodigo))
            Update.SetValue("Lector_CodigoPeso", New WELVAVEX.AccesoDatos.TValue(Me._Cols.CodigoPeso))
            Update.SetValue("Lector_InicioPeso", New WELVAVEX.AccesoDatos.TValue(Me._Cols.InicioPeso))
            Update.SetValue("Lector_FinalPeso", New WELVAVEX.AccesoDatos.TValue(Me._Cols.FinalPeso))
            Update.SetValue("Caja_Lector_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            ' These three equality conditions identify the row by the same composite key that
            ' Insert writes.
            Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_Id))

            If Update.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Update.MSG_Error, "Modify")
                _MsgError = Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row for the key in Col, then records the delete in the log. The outcome depends
    ''' only on the delete itself.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Concepto is set before the delete so the log entry names this class.
            _Bitacora.Concepto = Me.GetType.Name
            Dim Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            Delete.Table = "Caja_Lector"

            Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            Delete.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
            Delete.Where(New WELVAVEX.AccesoDatos.TField("Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_Id))

            If Delete.Execute Then
                ' The entry stores the SQL text that Delete just ran along with the three key
                ' values; the last two arguments are fixed at 0 and "".
                _Bitacora.Add("Caja_Lector", Delete.SQL, _Cols.Emp_Id, _Cols.Suc_Id, _Cols.Caja_Id, 0, "")
                ' The log is saved in its own BeginTransaction/Commit pair. A False from Guardar
                ' is raised as an exception, rolled back and absorbed here, so it never reaches
                ' the outer Catch.
                Try
                    _Transaccion.BeginTransaction()
                    If _Bitacora.Guardar = False Then
                        Throw New Exception(_Bitacora.MSG_Error)
                    End If
                    _Transaccion.Commit()
                Catch ex As Exception
                    _Transaccion.RollBack()
                End Try
                ' True is returned whenever the delete executed, whether or not the log entry was
                ' committed.
                Return True
            Else
                Call Save_Msg(Me, Delete.MSG_Error, "Remove")
                _MsgError = Delete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row for the key in Col and copies it back into Col. False covers both an
    ''' empty result and a database error, so callers must check _Eof or _MsgError to tell which one
    ''' happened.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Qy As TQuery
        Dim Dr As DataRow
        Try

            Qy = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Qy.Selected(New TField("A", "Emp_Id"))
            Qy.Selected(New TField("A", "Suc_Id"))
            Qy.Selected(New TField("A", "Caja_Id"))
            Qy.Selected(New TField("A", "Lector_Puerto"))
            Qy.Selected(New TField("A", "Lector_BitsXSegundo"))
            Qy.Selected(New TField("A", "Lector_BitDato"))
            Qy.Selected(New TField("A", "Lector_Paridad"))
            Qy.Selected(New TField("A", "Lector_ParadaBit"))
            Qy.Selected(New TField("A", "Lector_ControlFujo"))
            Qy.Selected(New TField("A", "Lector_InicioCodigo"))
            Qy.Selected(New TField("A", "Lector_FinalCodigo"))
            Qy.Selected(New TField("A", "Lector_CodigoPeso"))
            Qy.Selected(New TField("A", "Lector_InicioPeso"))
            Qy.Selected(New TField("A", "Lector_FinalPeso"))

            Qy.From(New TFrom("Caja_Lector", "A", True))

            ' The operator argument is left to the Where method's default, unlike the explicit
            ' OperadoresFiltros.Igual used in Modify and Remove.
            Qy.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            Qy.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), , New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
            Qy.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), , New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_Id))

            If Qy.Open Then
                ' With no match, _Eof becomes True, _MsgError gets "No hay datos" and Col is
                ' reset, so no stale values remain after a failed lookup.
                If Qy.RowCount > 0 Then

                    _Eof = False

                    ' Clear runs before the result is added, so Tables(0) read by Record_Load is
                    ' always this query's table.
                    Call Clear()
                    Me._Data.Tables.Add(Qy.Data)

                    Call Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    Me._Cols.Initialize()

                    Return False
                End If
            Else
                Call Save_Msg(Me, Qy.MSG_Error)
                _MsgError = Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the readers of one company and branch for selection. Zero rows still returns True;
    ''' only _Eof reports that nothing was found.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Qy As TQuery

        Try

            Qy = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' The aliases Id and Nombre give the result the column names that other listings
            ' share, with the port standing in as the display name.
            Qy.Selected(New TField("A", "Caja_Id", "Id"))
            Qy.Selected(New TField("A", "Lector_Puerto", "Nombre"))

            Qy.From(New TFrom("Caja_Lector", "A", True))

            Qy.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            Qy.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))

            ' An Id filter narrows the result to one Caja_Id, a Nombre filter matches on the port,
            ' and any other TipoFiltro lists every reader of the company and branch.
            If Param.TipoFiltro = TParam.Id Then
                Qy.Where(New WELVAVEX.AccesoDatos.TField("Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' The Parecido operator with a TConjunto value filters by similarity on
                ' Lector_Puerto rather than by equality.
                Qy.Where(New WELVAVEX.AccesoDatos.TField("Lector_Puerto"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            ' Rows come back sorted by port, matching the Nombre column.
            Qy.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Lector_Puerto"), TipoOrden.Ascendente)

            If Qy.Open Then

                ' For example, 3 rows give _Eof False and 0 rows give _Eof True.
                _Eof = IIf(Qy.RowCount > 0, False, True)

                Call Clear()

                Me._Data.Tables.Add(Qy.Data)

                Me._MsgError = ""
                ' Col is reset because the listing holds only Id and Nombre and cannot fill a full
                ' record.
                Me._Cols.Initialize()

                Return True

            Else
                Call Save_Msg(Me, Qy.MSG_Error, "List")
                _MsgError = Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of the first table, so it needs at least one row, which ListKey
    ''' checks before calling it. A null column makes its CType throw, and ListKey's Catch turns
    ''' that into a False result.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Dr As DataRow

        ' Initialize runs first, so fields this method does not assign do not keep values from an
        ' earlier record.
        Me._Cols.Initialize()

        Dr = Me._Data.Tables(0).Rows(0)

        Me._Cols.Emp_Id = CType(Dr("Emp_Id"), Integer)
        Me._Cols.Suc_Id = CType(Dr("Suc_Id"), Integer)
        Me._Cols.Caja_Id = CType(Dr("Caja_Id"), Integer)
        Me._Cols.Puerto = CType(Dr("Lector_Puerto"), String)
        Me._Cols.BitsXSegundo = CType(Dr("Lector_BitsXSegundo"), Integer)
        Me._Cols.BitDato = CType(Dr("Lector_BitDato"), Integer)
        Me._Cols.Paridad = CType(Dr("Lector_Paridad"), String)
        Me._Cols.ParadaBit = CType(Dr("Lector_ParadaBit"), Integer)
        Me._Cols.ControlFujo = CType(Dr("Lector_ControlFujo"), String)
        Me._Cols.InicioCodigo = CType(Dr("Lector_InicioCodigo"), Integer)
        Me._Cols.FinalCodigo = CType(Dr("Lector_FinalCodigo"), Integer)
        Me._Cols.CodigoPeso = CType(Dr("Lector_CodigoPeso"), String)
        Me._Cols.InicioPeso = CType(Dr("Lector_InicioPeso"), Integer)
        Me._Cols.FinalPeso = CType(Dr("Lector_FinalPeso"), Integer)

        Dr = Nothing

    End Sub

    ''' <summary>
    ''' Always returns 1, because the key for this table comes from the caller through Col and is
    ''' never generated here.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
