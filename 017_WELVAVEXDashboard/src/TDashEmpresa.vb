' Maps the Empresa table onto the TManagerTable operations, moving company data between the
' TRegEmpresaDash record held in Col and queries built on the inherited transaction's connection.
' ListKey loads one company by Col.Emp_Id into the inherited data set, and Record_Load then copies
' that row into Col. List and Lista return company summaries without filling Col. Empresa_Inserta
' replaces the whole table: it calls Remove, then reuses Col as a buffer, filling it from each
' input record before each Insert. The public data methods report errors as a False or Nothing
' result rather than as exceptions, usually logging them through Metodos.Save_Msg and keeping the
' message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TDashEmpresa
    Inherits TManagerTable

    ''' <summary>
    ''' _Cols is the single working record: Insert and Modify read from it, Record_Load writes to
    ''' it, and Empresa_Inserta overwrites it for each row, so its contents after a call depend on
    ''' which method ran last.
    ''' </summary>
    Private _Cols As New TRegEmpresaDash
    Private _Usuario As TRegSegUsuario

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegEmpresaDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEmpresaDash)
            _Cols = value
        End Set
    End Property

    Public Property Usuario() As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As TRegSegUsuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one row from the current Col values. Emp_Id is used as set in Col, not taken from
    ''' GetNext_Identity, and the update timestamp is the local clock at call time. The social media
    ''' fields that Modify writes are not written here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim QInsert As New TInsert(_Transaccion.Conexion)
            QInsert.Table = "Empresa"
            QInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            QInsert.Into("Calendario_Id", New TValue(_Cols.Calendario_Id))
            QInsert.Into("Emp_Nombre", New TValue(_Cols.Nombre))
            QInsert.Into("Emp_Cedula", New TValue(_Cols.Cedula))
            QInsert.Into("Emp_Direccion", New TValue(_Cols.Direccion))
            QInsert.Into("Emp_Email", New TValue(_Cols.Email))
            QInsert.Into("Emp_Fax", New TValue(_Cols.Fax))
            QInsert.Into("Emp_Telefono", New TValue(_Cols.Telefono))
            QInsert.Into("Emp_Site", New TValue(_Cols.Site))
            QInsert.Into("Emp_Mision", New TValue(_Cols.Mision))
            QInsert.Into("Emp_Razon_Social", New TValue(_Cols.Razon_Social))
            QInsert.Into("Emp_Nombre_Comercial", New TValue(_Cols.Nombre_Comercial))
            QInsert.Into("Emp_Fecha_Actualizacion", New TValue(Now))
            If QInsert.Execute Then
                Return True
            Else
                ' A failed Execute is logged under the name Insert, and its message is kept in
                ' _MsgError so the caller can read the reason after getting False.
                Call Metodos.Save_Msg(Me, QInsert.MSG_Error, "Insert")
                _MsgError = QInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the editable columns of the row whose Emp_Id equals Col.Emp_Id, including the five
    ''' social media columns, and refreshes the timestamp. Emp_Id and Calendario_Id themselves are
    ''' not changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim QUpDate As New TUpdate(_Transaccion.Conexion)
            QUpDate.Table = "Empresa"
            QUpDate.SetValue("Emp_Nombre", New TValue(_Cols.Nombre))
            QUpDate.SetValue("Emp_Cedula", New TValue(_Cols.Cedula))
            QUpDate.SetValue("Emp_Direccion", New TValue(_Cols.Direccion))
            QUpDate.SetValue("Emp_Email", New TValue(_Cols.Email))
            QUpDate.SetValue("Emp_Fax", New TValue(_Cols.Fax))
            QUpDate.SetValue("Emp_Telefono", New TValue(_Cols.Telefono))
            QUpDate.SetValue("Emp_Site", New TValue(_Cols.Site))
            QUpDate.SetValue("Emp_Mision", New TValue(_Cols.Mision))
            QUpDate.SetValue("Emp_Razon_Social", New TValue(_Cols.Razon_Social))
            QUpDate.SetValue("Emp_Nombre_Comercial", New TValue(_Cols.Nombre_Comercial))
            QUpDate.SetValue("Emp_Facebook", New TValue(_Cols.Facebook))
            QUpDate.SetValue("Emp_Youtube", New TValue(_Cols.Youtube))
            QUpDate.SetValue("Emp_Instagram", New TValue(_Cols.Instagram))
            QUpDate.SetValue("Emp_Twitter", New TValue(_Cols.Twitter))
            QUpDate.SetValue("Emp_Pinterest", New TValue(_Cols.Pinterest))
            QUpDate.SetValue("Emp_Fecha_Actualizacion", New TValue(Now))
            QUpDate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If QUpDate.Execute Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, QUpDate.MSG_Error, "Modify")
                _MsgError = QUpDate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' No Where clause is added, so the delete covers the whole Empresa table rather than only
    ''' Col.Emp_Id. Empresa_Inserta depends on this to clear the table before reloading it.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim QDelete As New TDelete(_Transaccion.Conexion)
            QDelete.Table = "Empresa"
            If QDelete.Execute Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, QDelete.MSG_Error, "Remove")
                _MsgError = QDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches the single company identified by Col.Emp_Id. On a hit, the previous data set is
    ''' cleared, the result is added as table 0, and Record_Load copies row 0 into Col. When there
    ''' are no rows, Col is reset, _Eof is set and False is returned even though the query ran, so
    ''' callers tell "not found" from a failed query by checking _Eof.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim QTemp As New TQuery(_Transaccion.Conexion)
            QTemp.Selected(New TField("Emp_Id"))
            QTemp.Selected(New TField("Calendario_Id"))
            QTemp.Selected(New TField("Emp_Nombre"))
            QTemp.Selected(New TField("Emp_Cedula"))
            QTemp.Selected(New TField("Emp_Direccion"))
            QTemp.Selected(New TField("Emp_Email"))
            QTemp.Selected(New TField("Emp_Fax"))
            QTemp.Selected(New TField("Emp_Telefono"))
            QTemp.Selected(New TField("Emp_Site"))
            QTemp.Selected(New TField("Emp_Mision"))
            QTemp.Selected(New TField("Emp_Razon_Social"))
            QTemp.Selected(New TField("Emp_Nombre_Comercial"))
            QTemp.Selected(New TField("Emp_Fecha_Actualizacion"))
            QTemp.From(New TFrom("Empresa", "A", True))
            QTemp.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If QTemp.Open Then
                If QTemp.RowCount > 0 Then
                    _Eof = False
                    Call Clear()
                    _Data.Tables.Add(QTemp.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Metodos.Save_Msg(Me, QTemp.MSG_Error, "ListKey")
                _MsgError = QTemp.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a summary (Id, Nombre, Cédula, Razón) of companies ordered by name, filtered by
    ''' exact Id or by a name pattern depending on Param.TipoFiltro; any other filter type lists
    ''' every company. Unlike ListKey, an empty result still returns True with _Eof set. Col is
    ''' reset because the rows stay in the data set instead of being loaded into the record.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim QTemp As New TQuery(_Transaccion.Conexion)
            QTemp.Selected(New TField("A", "Emp_Id", "Id"))
            QTemp.Selected(New TField("A", "Emp_Nombre", "Nombre"))
            QTemp.Selected(New TField("A", "Emp_Cedula", "Cédula"))
            QTemp.Selected(New TField("A", "Emp_Razon_Social", "Razón"))
            QTemp.From(New TFrom("Empresa", "A", True))

            If Param.TipoFiltro = TParam.Id Then
                QTemp.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                QTemp.Where(New TField("A", "Emp_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            QTemp.OrdenBy("A", "Emp_Nombre", TipoOrden.Ascendente)

            If QTemp.Open Then
                _Eof = If(QTemp.RowCount > 0, False, True)
                Call Clear()
                _Data.Tables.Add(QTemp.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Call Metodos.Save_Msg(Me, QTemp.MSG_Error, "List")
                _MsgError = QTemp.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds TRegEcoEmpresa records (id, name, cédula) for every company, with no filter or
    ''' ordering. It returns Nothing, not an empty list, when the table is empty or the query fails
    ''' to open, so callers must check for Nothing. Only the exception path logs and sets _MsgError.
    ''' </summary>
    Public Function Lista() As List(Of TRegEcoEmpresa)
        Try
            Dim QEmpresas As New TQuery(_Transaccion.Conexion)

            ' Assigning to the function name sets the value that Return Lista hands back, which is
            ' why the Nothing branches below replace it.
            Lista = New List(Of TRegEcoEmpresa)
            QEmpresas.Selected(New TField("A", "Emp_Id", "Id"))
            QEmpresas.Selected(New TField("A", "Emp_Nombre", "Nombre"))
            QEmpresas.Selected(New TField("A", "Emp_Cedula", "Cedula"))
            QEmpresas.From(New TFrom("Empresa", "A", True))
            If QEmpresas.Open Then
                If QEmpresas.RowCount > 0 Then
                    Dim TRegEco As TRegEcoEmpresa
                    For Each Fila As DataRow In QEmpresas.Data.Rows
                        TRegEco = New TRegEcoEmpresa
                        ' The column aliases given in the Selected calls above are used here as
                        ' row keys, so renaming an alias there must be mirrored here.
                        TRegEco.Empresa_Id = Fila("Id")
                        TRegEco.Nombre = Fila("Nombre")
                        TRegEco.Cedula = Fila("Cedula")
                        Lista.Add(TRegEco)
                    Next

                Else
                    Lista = Nothing
                End If
            Else
                Lista = Nothing
            End If

            Return Lista
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the entire Empresa table with pListaEmpresa: Remove clears all rows, then each
    ''' record is copied into Col and inserted. The first failed Insert throws its message, and the
    ''' Catch logs it and returns False. Rows already deleted or inserted by then are not undone
    ''' here. An empty list leaves the table empty and returns True.
    ''' </summary>
    Public Function Empresa_Inserta(ByVal pListaEmpresa As List(Of TRegEmpresaDash)) As Boolean
        Try
            If Remove() Then
                For Each RegEmpresa In pListaEmpresa
                    ' Only the columns that Insert writes are copied, apart from the timestamp;
                    ' the social media fields in each input record are ignored.
                    _Cols.Emp_Id = RegEmpresa.Emp_Id
                    _Cols.Calendario_Id = RegEmpresa.Calendario_Id
                    _Cols.Nombre = RegEmpresa.Nombre
                    _Cols.Cedula = RegEmpresa.Cedula
                    _Cols.Direccion = RegEmpresa.Direccion
                    _Cols.Email = RegEmpresa.Email
                    _Cols.Fax = RegEmpresa.Fax
                    _Cols.Telefono = RegEmpresa.Telefono
                    _Cols.Site = RegEmpresa.Site
                    _Cols.Mision = RegEmpresa.Mision
                    _Cols.Razon_Social = RegEmpresa.Razon_Social
                    _Cols.Nombre_Comercial = RegEmpresa.Nombre_Comercial

                    If Not Insert() Then
                        Throw New Exception(MSG_Error)
                    End If
                Next

            Else
                Throw New Exception(MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resets Col, then copies row 0 of table 0 into it. Callers must have loaded a non-empty table
    ''' first, as ListKey does after checking RowCount. Emp_Nombre is mapped from DBNull to an empty
    ''' string.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Calendario_Id = .Item("Calendario_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Emp_Nombre")), .Item("Emp_Nombre"), "")
            _Cols.Cedula = .Item("Emp_Cedula")
            _Cols.Direccion = .Item("Emp_Direccion")
            _Cols.Email = .Item("Emp_Email")
            _Cols.Fax = .Item("Emp_Fax")
            _Cols.Telefono = .Item("Emp_Telefono")
            _Cols.Site = .Item("Emp_Site")
            _Cols.Mision = .Item("Emp_Mision")
            _Cols.Razon_Social = .Item("Emp_Razon_Social")
            _Cols.Nombre_Comercial = .Item("Emp_Nombre_Comercial")
        End With
    End Sub

    ''' <summary>
    ''' The next key is MAX(Emp_Id) + 1; for example, a highest Emp_Id of 41 gives 42. An empty
    ''' table makes MAX return DBNull, which gives 1, and a query that fails to open also gives 1.
    ''' Insert does not call this, so callers must set Col.Emp_Id themselves.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim QTemp As New TQuery(_Transaccion.Conexion)
        QTemp.Selected(New TMax(New TField("A", "Emp_Id"), "Maximo"))
        QTemp.From(New TFrom("Empresa", "A", True))

        If QTemp.Open Then
            If IsDBNull(QTemp.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return QTemp.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Return 1
        End If
    End Function
End Class
