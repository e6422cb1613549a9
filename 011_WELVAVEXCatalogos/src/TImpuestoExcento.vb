' Two table managers keep rows of the Impuesto_Exento_Cliente and Impuesto_Exento_Tipo_Cliente
' tables, each keyed by Emp_ID, Impuesto_ID and a third column (Cliente_ID or Tipo_ID). Both
' follow one pattern: the caller fills the key fields on Col, then calls Insert, Modify, Remove,
' ListKey or List. Each of these builds a command object on _Transaccion.Conexion, runs it and
' returns a Boolean. On failure the error text goes into _MsgError and is usually logged through
' Metodos.Save_Msg. ListKey copies the first matching row back into Col, while List leaves its
' rows in _Data and resets Col.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.ModuloParametros
Imports WELVAVEX.LDSeguridad
Imports WELVAVEX.Precio
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Manager for Impuesto_Exento_Cliente rows, identified by company, client and tax. _Cols is both
''' the input key for every command and the output of a keyed lookup.
''' </summary>
Public Class TImpuestoExcentoCliente
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The connection is handed to the base class, and the methods below reach it as
    ''' _Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Shared by every method here: commands read their key values from it, and Record_Load or
    ''' Initialize overwrite it.
    ''' </summary>
    Private _Cols As New TRegImpuestoExcentoCliente

    ''' <summary>
    ''' Assigning a new record replaces the instance, so later commands use the caller's object and
    ''' its key values.
    ''' </summary>
    Public Property Col() As TRegImpuestoExcentoCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegImpuestoExcentoCliente)
            _Cols = value
        End Set
    End Property


#Region "Metodos Generador"

    ''' <summary>
    ''' Writes the three key columns from _Cols plus a timestamp. Returns True only when Execute
    ''' succeeds. A False result from Execute and a thrown exception both end in False with
    ''' _MsgError set.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Impuesto_Exento_Cliente"
            Ins.Into("Emp_ID", New TValue(_Cols.Emp_ID))
            Ins.Into("Cliente_ID", New TValue(_Cols.Cliente_ID))
            Ins.Into("Impuesto_ID", New TValue(_Cols.Impuesto_ID))
            ' Now is read when Insert runs, on the machine running this code.
            Ins.Into("Impuesto_Fec_Actualizacion", New TValue(Now))

            If Ins.Execute() Then
                Return True
            Else
                Metodos.Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' In the catch branch the exception's Source is passed as the location tag instead of
            ' the method name.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Targets the row whose Emp_ID, Cliente_ID and Impuesto_ID match the current _Cols values.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Modif As New TUpdate(_Transaccion.Conexion)
            Modif.Table = "Impuesto_Exento_Cliente"
            Modif.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Modif.Where(New TField("Cliente_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_ID))
            Modif.Where(New TField("Impuesto_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_ID))

            If Modif.Execute() Then
                Return True
            Else
                Metodos.Save_Msg(Me, Modif.MSG_Error, "Modify")
                _MsgError = Modif.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same three-column key filter as Modify. In this class a failure only sets _MsgError
    ''' and is not passed to Metodos.Save_Msg.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Remov As New TDelete(_Transaccion.Conexion)
            Remov.Table = "Impuesto_Exento_Cliente"
            Remov.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Remov.Where(New TField("Cliente_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_ID))
            Remov.Where(New TField("Impuesto_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_ID))

            If Remov.Execute() Then
                Return True
            Else
                _MsgError = Remov.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keyed lookup with three possible outcomes. A match returns True with the first row in _Cols.
    ''' No match returns False with _Eof True. A query failure returns False with _Eof left as it
    ''' was, so _Eof tells a caller which kind of False it got.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim SQLQ As New TQuery(_Transaccion.Conexion)

            SQLQ.Selected(New TField("A", "Emp_ID"))
            SQLQ.Selected(New TField("A", "Cliente_ID"))
            SQLQ.Selected(New TField("A", "Impuesto_ID"))
            SQLQ.From(New TFrom("Impuesto_Exento_Cliente", "A", True))

            SQLQ.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            SQLQ.Where(New TField("A", "Cliente_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_ID))
            SQLQ.Where(New TField("A", "Impuesto_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_ID))


            If SQLQ.Open Then
                If SQLQ.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new result is added so that Record_Load can read it as
                    ' table 0.
                    Clear()
                    _Data.Tables.Add(SQLQ.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Resets _Cols so Col does not keep showing the key values that found nothing.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, SQLQ.MSG_Error, "ListKey")
                _MsgError = SQLQ.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same key-filtered query as ListKey but keeps the rows in _Data. Returns True even
    ''' when nothing matches.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            'Mostrar un registro
            Dim SQLQ As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            SQLQ.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"))
            SQLQ.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cliente_ID"))
            SQLQ.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_ID"))
            SQLQ.From(New WELVAVEX.AccesoDatos.TFrom("Impuesto_Exento_Cliente", "A", True))
            SQLQ.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            SQLQ.Where(New WELVAVEX.AccesoDatos.TField("A", "Cliente_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_ID))
            SQLQ.Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_ID))

            If SQLQ.Open Then
                ' For example, a query returning 0 rows sets _Eof to True while the method still
                ' returns True.
                _Eof = SQLQ.RowCount <= 0
                Clear()
                _Data.Tables.Add(SQLQ.Data)
                _MsgError = ""
                ' _Cols is reset after the rows are loaded, so the results are reachable only
                ' through _Data. The caller must set the key again before the next call.
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, SQLQ.MSG_Error, "List")
                _MsgError = SQLQ.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads only row 0 of table 0, so at least one row must exist. ListKey calls it only after
    ''' RowCount &gt; 0. CInt throws if a column holds DBNull.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_ID = CInt(Row("Emp_ID"))
        _Cols.Cliente_ID = CInt(Row("Cliente_ID"))
        _Cols.Impuesto_ID = CInt(Row("Impuesto_ID"))
        Row = Nothing
    End Sub

    ''' <summary>
    ''' Always returns 1. Key values here come from the caller through Col, not from a generated
    ''' identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region
End Class

''' <summary>
''' Same pattern as TImpuestoExcentoCliente, but for Impuesto_Exento_Tipo_Cliente, keyed by Emp_ID,
''' Tipo_ID and Impuesto_ID.
''' </summary>
Public Class TImpuestoExcentoTipoCliente
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Key and result record for this table, read by every command and overwritten by Record_Load
    ''' or Initialize.
    ''' </summary>
    Private _Cols As New TRegImpuestoExcentoTipoCliente

    Public Property Col() As TRegImpuestoExcentoTipoCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegImpuestoExcentoTipoCliente)
            _Cols = value
        End Set
    End Property


#Region "Metodos Generador"

    ''' <summary>
    ''' Inserts the three key values from _Cols and stamps Impuesto_Fec_Actualizacion with the
    ''' current time. Returns False with _MsgError set when Execute fails or throws.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Impuesto_Exento_Tipo_Cliente"
            Ins.Into("Emp_ID", New TValue(_Cols.Emp_ID))
            Ins.Into("Tipo_ID", New TValue(_Cols.Tipo_ID))
            Ins.Into("Impuesto_ID", New TValue(_Cols.Impuesto_ID))
            Ins.Into("Impuesto_Fec_Actualizacion", New TValue(Now))

            If Ins.Execute() Then
                Return True
            Else
                Metodos.Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Targets the row whose Emp_ID, Tipo_ID and Impuesto_ID match _Cols.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Modif As New TUpdate(_Transaccion.Conexion)
            Modif.Table = "Impuesto_Exento_Tipo_Cliente"
            Modif.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Modif.Where(New TField("Tipo_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_ID))
            Modif.Where(New TField("Impuesto_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_ID))

            If Modif.Execute() Then
                Return True
            Else
                Metodos.Save_Msg(Me, Modif.MSG_Error, "Modify")
                _MsgError = Modif.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the full three-column key. Unlike the client class, a failure here is also logged
    ''' through Metodos.Save_Msg.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Remov As New TDelete(_Transaccion.Conexion)
            Remov.Table = "Impuesto_Exento_Tipo_Cliente"
            Remov.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            Remov.Where(New TField("Tipo_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_ID))
            Remov.Where(New TField("Impuesto_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_ID))

            If Remov.Execute() Then
                Return True
            Else
                Metodos.Save_Msg(Me, Remov.MSG_Error, "Remove")
                _MsgError = Remov.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True and fills _Cols from the first matching row. On no match it returns False with
    ''' _Eof True and "No hay datos". On a query failure it returns False with _Eof unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim SQLQ As New TQuery(_Transaccion.Conexion)

            SQLQ.Selected(New TField("A", "Emp_ID"))
            SQLQ.Selected(New TField("A", "Tipo_ID"))
            SQLQ.Selected(New TField("A", "Impuesto_ID"))
            SQLQ.From(New TFrom("Impuesto_Exento_Tipo_Cliente", "A", True))

            SQLQ.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            SQLQ.Where(New TField("A", "Tipo_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_ID))
            SQLQ.Where(New TField("A", "Impuesto_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_ID))


            If SQLQ.Open Then
                If SQLQ.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first lets the fresh result become table 0 for Record_Load.
                    Clear()
                    _Data.Tables.Add(SQLQ.Data)
                    Record_Load()
                    Return True
                Else
                    ' Marks the empty result and resets _Cols so stale key values are not mistaken
                    ' for a found row.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, SQLQ.MSG_Error, "ListKey")
                _MsgError = SQLQ.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Fills _Data with the key-filtered rows and returns True on any successful open, even with
    ''' zero rows. _Eof reports the empty case.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            'Mostrar un registro
            Dim SQLQ As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            SQLQ.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"))
            SQLQ.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tipo_ID"))
            SQLQ.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_ID"))
            SQLQ.From(New WELVAVEX.AccesoDatos.TFrom("Impuesto_Exento_Tipo_Cliente", "A", True))
            SQLQ.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
            SQLQ.Where(New WELVAVEX.AccesoDatos.TField("A", "Tipo_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_ID))
            SQLQ.Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_ID))

            If SQLQ.Open Then
                _Eof = SQLQ.RowCount <= 0
                Clear()
                _Data.Tables.Add(SQLQ.Data)
                _MsgError = ""
                ' Col is emptied after the query, so callers must reassign the key fields before
                ' calling another method.
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, SQLQ.MSG_Error, "List")
                _MsgError = SQLQ.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires a non-empty first table, because row 0 is read without a count check. Each key
    ''' column is converted with CInt.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_ID = CInt(Row("Emp_ID"))
        _Cols.Tipo_ID = CInt(Row("Tipo_ID"))
        _Cols.Impuesto_ID = CInt(Row("Impuesto_ID"))
        Row = Nothing
    End Sub

    ''' <summary>
    ''' Constant 1. Rows here are identified by caller-supplied key values rather than a generated
    ''' number.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region
End Class
