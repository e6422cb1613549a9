' Keeps rows of the Banco_Cuenta_Deposito table in step with one in-memory record, _Cols, which is
' the input for every write and the output of a keyed read. Insert, Modify and Remove build a
' TInsert, TUpdate or TDelete from _Cols and run it on the connection held by the inherited
' _Transaccion; rows are matched on Emp_id, Banco_Id and Cuenta_Id. ListKey loads one row into the
' shared _Data set and then into _Cols through Record_Load. List fills _Data with many rows, and
' Lista returns typed records instead. Failures are logged with Save_Msg and their text is kept in
' _MsgError, so callers read it after a False or Nothing result.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.SysParam
Imports WELVAVEX.MENSAJES

#Region " TBancoCuentaDeposito "

Public Class TBancoCuentaDeposito
    Inherits TManagerTable

#Region " Decalacion de Variables "

    ''' <summary>
    ''' Current record: callers fill it before Insert, Modify, Remove or ListKey, and ListKey
    ''' overwrites it with the row it reads.
    ''' </summary>
    Private _Cols As TRegBancoCuentaDeposito = New TRegBancoCuentaDeposito
    ''' <summary>
    ''' Log object reused by every Remove call on this instance; each call sets Concepto and adds an
    ''' entry before saving.
    ''' </summary>
    Private _Bitacora As TBitacoraSQL = New TBitacoraSQL

#End Region

#Region " Constructores "

    ''' <summary>
    ''' Only hands the connection to the base class; every query here then runs on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region " Propiedades "

    ''' <summary>
    ''' Assigning a new object replaces the record that every later CRUD and list call reads from or
    ''' writes to.
    ''' </summary>
    Public Property Col As TRegBancoCuentaDeposito
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegBancoCuentaDeposito)
            _Cols = Value
        End Set
    End Property

#End Region

#Region " Metodos CRUD "

    ''' <summary>
    ''' Returns True only when the insert runs; a thrown error, including one from GetNext_Identity,
    ''' ends in the Catch and gives False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
#Region " Insert "
            Dim Ins As New TInsert(_Transaccion.Conexion)
            ' Any Cuenta_Id the caller set is overwritten here, and Emp_Id and Banco_Id must
            ' already be set because the next number is computed within that company and bank.
            _Cols.Cuenta_Id = GetNext_Identity()
            Ins.Table = "Banco_Cuenta_Deposito"
            Ins.Into("Emp_id", New TValue(_Cols.Emp_Id))
            Ins.Into("Banco_Id", New TValue(_Cols.Banco_Id))
            Ins.Into("Cuenta_Id", New TValue(_Cols.Cuenta_Id))
            Ins.Into("Cuenta_Nombre", New TValue(_Cols.Cuenta_Nombre))
            Ins.Into("Cuenta_Nombre_Comercial", New TValue(_Cols.Cuenta_Nombre_Comercial))
            Ins.Into("Cuenta_Cedula_Juridica", New TValue(_Cols.Cuenta_Cedula_Juridica))
            Ins.Into("Cuenta_Numero", New TValue(_Cols.Cuenta_Numero))
            Ins.Into("Cuenta_Numero_Cuenta_Cliente", New TValue(_Cols.Cuenta_Numero_Cuenta_Cliente))
            Ins.Into("Cuenta_Numero_IBAN", New TValue(_Cols.Cuenta_Numero_IBAN))
            Ins.Into("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            Ins.Into("Cuenta_Activa", New TValue(_Cols.Cuenta_Activa))
            ' TField passes GETDATE() as a database expression, so the timestamp comes from the
            ' server clock and not from _Cols.
            Ins.Into("Cuenta_Fec_Actualizacion", New TField("GETDATE()"))
            If Ins.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If
#End Region
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates every non-key column of the row whose three key columns equal those in _Cols; the
    ''' key columns themselves are only matched, never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
#Region " Update "
            Dim Up As New TUpdate(_Transaccion.Conexion)
            Up.Table = "Banco_Cuenta_Deposito"
            Up.SetValue("Cuenta_Nombre", New TValue(_Cols.Cuenta_Nombre))
            Up.SetValue("Cuenta_Nombre_Comercial", New TValue(_Cols.Cuenta_Nombre_Comercial))
            Up.SetValue("Cuenta_Cedula_Juridica", New TValue(_Cols.Cuenta_Cedula_Juridica))
            Up.SetValue("Cuenta_Numero", New TValue(_Cols.Cuenta_Numero))
            Up.SetValue("Cuenta_Numero_Cuenta_Cliente", New TValue(_Cols.Cuenta_Numero_Cuenta_Cliente))
            Up.SetValue("Cuenta_Numero_IBAN", New TValue(_Cols.Cuenta_Numero_IBAN))
            Up.SetValue("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            Up.SetValue("Cuenta_Activa", New TValue(_Cols.Cuenta_Activa))
            Up.SetValue("Cuenta_Fec_Actualizacion", New TField("GETDATE()"))
            ' All three key filters are needed to reach a single row; Cuenta_Id numbers repeat
            ' across companies and banks, as GetNext_Identity shows.
            Up.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Up.Where(New TField("Banco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Banco_Id))
            Up.Where(New TField("Cuenta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cuenta_Id))
            If Up.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Up.MSG_Error, "Modify")
                _MsgError = Up.MSG_Error
                Return False
            End If
#End Region
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row matching the three keys in _Cols, then writes the executed SQL to the log
    ''' inside its own transaction.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
#Region " Delete "
            ' The class name is recorded as the log concept, so entries show which table manager
            ' issued the delete.
            _Bitacora.Concepto = Me.GetType.Name
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Banco_Cuenta_Deposito"
            Del.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Banco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Banco_Id))
            Del.Where(New TField("Cuenta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cuenta_Id))
            If Del.Execute() Then
                ' Del.SQL is read only after Execute, so the log keeps the exact statement that
                ' ran, tagged with the company id.
                _Bitacora.Add("Banco_Cuenta_Deposito", Del.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                ' The log write is wrapped by itself: if Guardar fails or throws, the log
                ' transaction is rolled back and the error is dropped, and Remove still returns
                ' True because the delete already succeeded.
                Try
                    _Transaccion.BeginTransaction()
                    If _Bitacora.Guardar() = False Then
                        Throw New Exception(_Bitacora.MSG_Error)
                    End If
                    _Transaccion.Commit()
                Catch ex As Exception
                    ' The inner Try keeps a failing Rollback from escaping into the outer Catch,
                    ' which would turn a completed delete into a False result.
                    Try
                        _Transaccion.Rollback()
                    Catch
                    End Try
                End Try
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Del.MSG_Error, "Remove")
                _MsgError = Del.MSG_Error
                Return False
            End If
#End Region
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

#Region " Listados"

    ''' <summary>
    ''' Reads the single row matching the three keys in _Cols; False means either no row, with _Eof
    ''' True and _Cols reset, or a query error, where _Eof is left unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_id"))
            Q.Selected(New TField("A", "Banco_Id"))
            Q.Selected(New TField("A", "Cuenta_Id"))
            Q.Selected(New TField("A", "Cuenta_Nombre"))
            Q.Selected(New TField("A", "Cuenta_Nombre_Comercial"))
            Q.Selected(New TField("A", "Cuenta_Cedula_Juridica"))
            Q.Selected(New TField("A", "Cuenta_Numero"))
            Q.Selected(New TField("A", "Cuenta_Numero_Cuenta_Cliente"))
            Q.Selected(New TField("A", "Cuenta_Numero_IBAN"))
            Q.Selected(New TField("A", "Codigo_Interfaz"))
            Q.Selected(New TField("A", "Cuenta_Activa"))
            Q.Selected(New TField("A", "Cuenta_Fec_Actualizacion"))
            Q.From(New TFrom("Banco_Cuenta_Deposito", "A", True))
            Q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("Banco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Banco_Id))
            Q.Where(New TField("Cuenta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cuenta_Id))
            If Q.Open() Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, and Record_Load then reads
                    ' Tables(0).
                    Me.Clear()
                    _Data.Tables.Add(Q.Data)
#Region " Carga el DataRow "
                    Record_Load()
#End Region
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Initializing the record keeps the values of an earlier read from looking
                    ' like a match for a missing key.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always filters by company; TipoFiltro then adds either a Banco_Id filter from Param.Id or a
    ''' Cuenta_Activa filter from Param.Activo, and any other value returns every account of the
    ''' company.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Banco_Id"))
            Q.Selected(New TField("A", "Cuenta_Id"))
            Q.Selected(New TField("A", "Cuenta_Nombre"))
            Q.Selected(New TField("A", "Cuenta_Nombre_Comercial"))
            Q.Selected(New TField("A", "Cuenta_Cedula_Juridica"))
            Q.Selected(New TField("A", "Cuenta_Numero"))
            Q.Selected(New TField("A", "Cuenta_Numero_Cuenta_Cliente"))
            Q.Selected(New TField("A", "Cuenta_Numero_IBAN"))
            Q.Selected(New TField("A", "Codigo_Interfaz"))
            Q.Selected(New TField("A", "Cuenta_Activa"))
            Q.Selected(New TField("A", "Cuenta_Fec_Actualizacion"))
            Q.From(New TFrom("Banco_Cuenta_Deposito", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Q.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Activo Then
                Q.Where(New TField("A", "Cuenta_Activa"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If
            Q.OrdenBy(New TField("A", "Cuenta_Id"), TipoOrden.Ascendente)
            If Q.Open() Then
                ' An empty result still returns True; only _Eof tells the caller there were no
                ' rows, for example zero rows gives _Eof = True.
                _Eof = Not (Q.RowCount > 0)
                Clear()
                _Data.Tables.Add(Q.Data)

                _MsgError = ""
                ' _Cols is reset because a list loads no current record; callers read the rows
                ' from _Data instead.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike List, always filters by company and Param.Id as the bank, ignoring TipoFiltro, and
    ''' returns a new record object per row ordered by Cuenta_Id.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegBancoCuentaDeposito)
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Dim Oferta As List(Of TRegBancoCuentaDeposito) = New List(Of TRegBancoCuentaDeposito)
            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Banco_Id"))
            Q.Selected(New TField("A", "Cuenta_Id"))
            Q.Selected(New TField("A", "Cuenta_Nombre"))
            Q.Selected(New TField("A", "Cuenta_Nombre_Comercial"))
            Q.Selected(New TField("A", "Cuenta_Cedula_Juridica"))
            Q.Selected(New TField("A", "Cuenta_Numero"))
            Q.Selected(New TField("A", "Cuenta_Numero_Cuenta_Cliente"))
            Q.Selected(New TField("A", "Cuenta_Numero_IBAN"))
            Q.Selected(New TField("A", "Codigo_Interfaz"))
            Q.Selected(New TField("A", "Cuenta_Activa"))
            Q.Selected(New TField("A", "Cuenta_Fec_Actualizacion"))
            Q.From(New TFrom("Banco_Cuenta_Deposito", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Q.OrdenBy(New TField("A", "Cuenta_Id"), TipoOrden.Ascendente)
            If Q.Open() Then
                ' Each row column is assigned straight to the matching property, so the column
                ' names here must stay the same as in the Selected calls above.
                Oferta = (From A As Object In Q.Data.Rows
                         Select New TRegBancoCuentaDeposito With {
                         .Emp_Id = A("Emp_Id"),
                         .Banco_Id = A("Banco_Id"),
                         .Cuenta_Id = A("Cuenta_Id"),
                         .Cuenta_Nombre = A("Cuenta_Nombre"),
                         .Cuenta_Nombre_Comercial = A("Cuenta_Nombre_Comercial"),
                         .Cuenta_Cedula_Juridica = A("Cuenta_Cedula_Juridica"),
                         .Cuenta_Numero = A("Cuenta_Numero"),
                         .Cuenta_Numero_Cuenta_Cliente = A("Cuenta_Numero_Cuenta_Cliente"),
                         .Cuenta_Numero_IBAN = A("Cuenta_Numero_IBAN"),
                         .Codigo_Interfaz = A("Codigo_Interfaz"),
                         .Cuenta_Activa = A("Cuenta_Activa"),
                         .Cuenta_Fec_Actualizacion = A("Cuenta_Fec_Actualizacion")
                         }).ToList()
            Else
                ' Throwing sends the query error to the Catch, where it is logged and stored in
                ' _MsgError.
                Throw New Exception(Q.MSG_Error)
            End If
            Return Oferta
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' On any error the result is Nothing rather than an empty list, so callers must check
            ' for Nothing before iterating.
            Return Nothing
        End Try
    End Function

#End Region

#Region " Metodos Generador "

#Region " Subs "

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols; ListKey calls it only after
    ''' confirming at least one row, which keeps Rows(0) in range.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initializing first clears any value left from a previous record before the columns are
        ' copied in.
        _Cols.Initialize()
        Dim r As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = r("Emp_Id")
        _Cols.Banco_Id = r("Banco_Id")
        _Cols.Cuenta_Id = r("Cuenta_Id")
        _Cols.Cuenta_Nombre = r("Cuenta_Nombre")
        _Cols.Cuenta_Nombre_Comercial = r("Cuenta_Nombre_Comercial")
        _Cols.Cuenta_Cedula_Juridica = r("Cuenta_Cedula_Juridica")
        _Cols.Cuenta_Numero = r("Cuenta_Numero")
        _Cols.Cuenta_Numero_Cuenta_Cliente = r("Cuenta_Numero_Cuenta_Cliente")
        _Cols.Cuenta_Numero_IBAN = r("Cuenta_Numero_IBAN")
        _Cols.Codigo_Interfaz = r("Codigo_Interfaz")
        _Cols.Cuenta_Activa = r("Cuenta_Activa")
        _Cols.Cuenta_Fec_Actualizacion = r("Cuenta_Fec_Actualizacion")
        r = Nothing
    End Sub

#End Region

#Region " Funciones "

    ''' <summary>
    ''' Next Cuenta_Id is MAX(Cuenta_Id) + 1 within the company and bank in _Cols; for example,
    ''' existing ids 1, 2 and 7 give 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Q As New TQuery(_Transaccion.Conexion)
        Q.Selected(New TMax(New TField("A", "Cuenta_Id"), "Maximo"))
        Q.From(New TFrom("Banco_Cuenta_Deposito", "A", True))
        Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Q.Where(New TField("Banco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Banco_Id))
        If Q.Open Then
            ' MAX over no rows returns a NULL value, so the first account of a bank gets 1.
            If IsDBNull(Q.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Q.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' If the query cannot be opened, no number is given and the error is raised.
            Throw New Exception(Q.MSG_Error)
        End If
    End Function

#End Region

#End Region

End Class

#End Region
