''' <summary>
''' Manages rows of the Empresa table on top of the TManagerTable base. _Cols holds the current
''' company record: Record_Load fills it from the first row of _Data, and Insert, Modify and Remove
''' write it back through TInsert, TUpdate and TDelete built on _Transaccion.Conexion. Insert runs
''' in one transaction that numbers the company as MAX(Emp_id)+1, links it to the session user, that
''' user's role and the users of every ancestor role, and seeds five Exp_Tiempo rows; the Catch
''' rolls that transaction back if any step fails. Remove deletes the company's rows in dependent
''' tables before the Empresa row, records each delete in a TBitacoraSQL, and saves that log in a
''' second transaction. Three list methods only return companies linked to Usuario through
''' Seg_Empresa_x_Usuario, so Usuario must be set before Insert, List, Lista or ListCombo. The
''' public methods catch exceptions, log them through MENSAJES.Save_Msg, keep the text in _MsgError
''' and report failure by returning False or Nothing.
''' </summary>
Public Class TEmpresa : Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Current company record. Record_Load fills it, and Insert, Modify, ModifyCedula, Remove and
    ''' ListKey read Emp_Id and the other values from it. The multi-row list methods reset it with
    ''' Initialize, so no stale record stays current after a list query.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegEmpresa
    ''' <summary>
    ''' Session user. It is never created here, so it must be assigned through Usuario before
    ''' Insert, List, Lista or ListCombo, which read its Rol_Id or Usuario_Id. If it is left unset,
    ''' those calls hit a null reference that their Catch turns into False or Nothing.
    ''' </summary>
    Private _Usuario As WELVAVEX.AccesoTablas.TRegSegUsuario
    ''' <summary>
    ''' Delete log shared by Remove and the Borrar helpers. Each successful delete appends its
    ''' table, SQL and Emp_Id, and Remove saves the accumulated entries after the deletions are
    ''' committed.
    ''' </summary>
    Private _Bitacora As New WELVAVEX.BITACORASQL.TBitacoraSQL
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Callers set Col.Emp_Id, or the whole record, before calling ListKey, Modify, ModifyCedula or
    ''' Remove, because each of them filters on that value.
    ''' </summary>
    Public Property Col As WELVAVEX.AccesoTablas.TRegEmpresa
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegEmpresa)
            _Cols = value
        End Set
    End Property
    Public Property Usuario As WELVAVEX.AccesoTablas.TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegUsuario)
            _Usuario = value
        End Set
    End Property
    ''' <summary>
    ''' Creates the company and its links in one transaction. The helpers leave their reason in
    ''' _MsgError, and that text is appended to the thrown message. The Catch logs it, keeps it in
    ''' _MsgError and rolls back, so a failure in the last step also undoes the Empresa row.
    ''' Nivel1_Id, Nivel2_Id and the Emp_Tipo, Codigo and Actividad establishment columns are not
    ''' written here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' The id is assigned here, after BeginTransaction and before the insert list is built,
            ' so the Emp_Id column and both helpers below, which read _Cols.Emp_Id, all use the
            ' same number.
            _Cols.Emp_Id = GetNext_Identity()
            Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            _Insert.Table = "Empresa"
            _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            _Insert.Into("Calendario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Calendario_Id))
            _Insert.Into("Emp_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            _Insert.Into("Emp_Cedula", New WELVAVEX.AccesoDatos.TValue(_Cols.Cedula))
            _Insert.Into("Emp_Direccion", New WELVAVEX.AccesoDatos.TValue(_Cols.Direccion))
            _Insert.Into("Emp_Email", New WELVAVEX.AccesoDatos.TValue(_Cols.Email))
            _Insert.Into("Emp_Fax", New WELVAVEX.AccesoDatos.TValue(_Cols.Fax))
            _Insert.Into("Emp_Telefono", New WELVAVEX.AccesoDatos.TValue(_Cols.Telefono))
            _Insert.Into("Emp_Site", New WELVAVEX.AccesoDatos.TValue(_Cols.Site))
            _Insert.Into("Emp_Mision", New WELVAVEX.AccesoDatos.TValue(_Cols.Mision))
            _Insert.Into("Emp_Razon_Social", New WELVAVEX.AccesoDatos.TValue(_Cols.Razon_Social))
            _Insert.Into("Emp_Nombre_Comercial", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre_Comercial))
            _Insert.Into("Emp_Giro", New WELVAVEX.AccesoDatos.TValue(_Cols.Giro))
            _Insert.Into("Emp_Registro", New WELVAVEX.AccesoDatos.TValue(_Cols.Registro))
            _Insert.Into("Emp_Iva_DL", New WELVAVEX.AccesoDatos.TValue(_Cols.IVA_DL))
            ' Emp_Fecha_Actualizacion takes the local clock at insert time, not a value from
            ' _Cols.
            _Insert.Into("Emp_Fecha_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            If Not _Insert.Execute() Then Throw New Exception(_Insert.MSG_Error)
            ' The Empresa row must exist before the link rows and Exp_Tiempo rows that carry its
            ' Emp_Id. Both helpers return False with _MsgError set instead of throwing, which is
            ' why an explicit Throw is needed to reach the rollback.
            If Not AsociarEmpresaAUsuario() Then Throw New Exception(" Error al asociar empresa Usuario " & _MsgError)
            If Not Inserta_EXP_Tiempos() Then Throw New Exception(" Error al crear tiempos para Express " & _MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes every editable column of _Cols back to the row whose Emp_Id matches; Emp_Id itself is
    ''' only the filter. It runs directly on _Transaccion.Conexion without calling BeginTransaction
    ''' and stamps Emp_Fecha_Actualizacion with Now. If Execute fails, the error is logged under the
    ''' label Modify and copied into _MsgError.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim _Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            _Update.Table = "Empresa"
            _Update.SetValue("Calendario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Calendario_Id))
            _Update.SetValue("Emp_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            _Update.SetValue("Emp_Cedula", New WELVAVEX.AccesoDatos.TValue(_Cols.Cedula))
            _Update.SetValue("Emp_Direccion", New WELVAVEX.AccesoDatos.TValue(_Cols.Direccion))
            _Update.SetValue("Emp_Email", New WELVAVEX.AccesoDatos.TValue(_Cols.Email))
            _Update.SetValue("Emp_Fax", New WELVAVEX.AccesoDatos.TValue(_Cols.Fax))
            _Update.SetValue("Emp_Telefono", New WELVAVEX.AccesoDatos.TValue(_Cols.Telefono))
            _Update.SetValue("Emp_Site", New WELVAVEX.AccesoDatos.TValue(_Cols.Site))
            _Update.SetValue("Emp_Mision", New WELVAVEX.AccesoDatos.TValue(_Cols.Mision))
            _Update.SetValue("Emp_Razon_Social", New WELVAVEX.AccesoDatos.TValue(_Cols.Razon_Social))
            _Update.SetValue("Emp_Nombre_Comercial", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre_Comercial))
            _Update.SetValue("Emp_Giro", New WELVAVEX.AccesoDatos.TValue(_Cols.Giro))
            _Update.SetValue("Emp_Registro", New WELVAVEX.AccesoDatos.TValue(_Cols.Registro))
            _Update.SetValue("Emp_Iva_DL", New WELVAVEX.AccesoDatos.TValue(_Cols.IVA_DL))
            _Update.SetValue("Emp_Fecha_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            _Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If _Update.Execute() Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, _Update.MSG_Error, "Modify")
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes a company by _Cols.Emp_Id. The five dependent tables (Parametro, Empresa_Min_Max,
    ''' Seg_Empresa_x_Usuario, Seg_Empresa_x_Rol and Exp_Tiempo) are cleared before the Empresa row,
    ''' all in one transaction. Any helper that returns False leads to a Throw of its _MsgError, so
    ''' the Catch rolls back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' A fresh log is created on each call, so entries from an earlier Remove are not saved
            ' again. Concepto is the runtime class name, which is TEmpresa here or the subclass
            ' name if this class is inherited.
            _Bitacora = New WELVAVEX.BITACORASQL.TBitacoraSQL
            _Bitacora.Concepto = Me.GetType().Name
            If Not BorrarParametrosAsociados() Then Throw New Exception(_MsgError)
            If Not BorrarMaxMinAsociados() Then Throw New Exception(_MsgError)
            If Not BorrarUsuariosAsociados() Then Throw New Exception(_MsgError)
            If Not BorrarRolesAsociados() Then Throw New Exception(_MsgError)
            If Not BorrarExpTiempo() Then Throw New Exception(_MsgError)
            If Not BorrarEmpresa() Then Throw New Exception(_MsgError)

            ' The deletions are committed before the log is written, and the log is saved in its
            ' own transaction. If Guardar fails, the Catch's RollBack runs after that first
            ' Commit, and Remove returns False even though the deletes were already committed.
            _Transaccion.Commit()
            _Transaccion.BeginTransaction()
            If Not _Bitacora.Guardar() Then Throw New Exception(_Bitacora.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one company by _Cols.Emp_Id, reading every column, including Nivel1_Id, Nivel2_Id and
    ''' the establishment fields that Record_Load reads in its guarded block. With a match, it
    ''' replaces _Data with the result and copies row 0 into _Cols. With no match, it sets _Eof,
    ''' stores "No hay datos" and resets _Cols, which also clears the Emp_Id the caller set.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Calendario_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Cedula"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Direccion"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Email"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Fax"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Telefono"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Site"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Mision"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Razon_Social"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre_Comercial"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Giro"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Iva_DL"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Registro"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Tipo_Establecimiento"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Codigo_Establecimiento_MH"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Actividad_Economica"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Clear runs before the new table is added, so the Tables(0) that Record_Load
                    ' reads is this result and not an older one.
                    _Data.Tables.Add(_Query.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Query.MSG_Error, "ListKey")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with Id, Nombre, Cédula and Razón for the companies linked to Usuario, ordered
    ''' by name. Empresa and Seg_Empresa_x_Usuario are joined through the two Where conditions
    ''' rather than a join clause. Unlike ListKey, it returns True even when nothing matches and
    ''' signals the empty case only through _Eof. It also resets _Cols, so no record is current
    ''' afterwards.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id", "Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre", "Nombre"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Cedula", "Cédula"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Razon_Social", "Razón"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Seg_Empresa_x_Usuario", "B", True))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Usuario_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Usuario.Usuario_Id))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))

            ' A TipoFiltro of Id narrows the list to one exact Emp_Id. A TipoFiltro of Nombre
            ' applies the Parecido operator to Emp_Nombre, with Param.Nombre wrapped in a
            ' TConjunto. Any other TipoFiltro adds no condition and lists all of the user's
            ' companies.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            End If
            _Query.OrdenBy("A", "Emp_Nombre")
            If _Query.Open Then
                _Eof = _Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Query.MSG_Error, "List")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query and filters as List, plus Giro, Registro and Iva, but maps the rows into
    ''' TRegEmpresa objects instead of storing them in _Data, so _Eof and _Cols stay untouched. An
    ''' empty result returns an empty list. A failed Open is thrown and caught, so any error returns
    ''' Nothing with _MsgError set.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegEmpresa)
        Try
            Dim _Lista As New List(Of WELVAVEX.AccesoTablas.TRegEmpresa)
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id", "Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre", "Nombre"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Cedula", "Cédula"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Razon_Social", "Razón"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Giro", "Giro"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Registro", "Registro"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Iva_DL", "Iva"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Seg_Empresa_x_Usuario", "B", True))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Usuario_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Usuario.Usuario_Id))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            End If
            _Query.OrdenBy("A", "Emp_Nombre")
            If _Query.Open Then
                ' The DataRow keys must match the aliases given to Selected above, accents
                ' included ('Cédula', 'Razón'). If one side is renamed without the other, the
                ' lookup throws and the method returns Nothing.
                _Lista = (From _DataRow In _Query.Data.Rows
                          Select New WELVAVEX.AccesoTablas.TRegEmpresa() _
                          With {.Emp_Id = _DataRow("Id"),
                                .Nombre = _DataRow("Nombre"),
                                .Cedula = _DataRow("Cédula"),
                                .Razon_Social = _DataRow("Razón"),
                                .Giro = _DataRow("Giro"),
                                .Registro = _DataRow("Registro"),
                                .IVA_DL = _DataRow("Iva")}).ToList
            Else
                Throw New Exception(_Query.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns only Id and Nombre of the user's companies, ordered by name, with no extra filter.
    ''' Otherwise it behaves like List and returns True with _Eof set when the user has no
    ''' companies.
    ''' </summary>
    Public Function ListCombo() As Boolean
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id", "Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre", "Nombre"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Seg_Empresa_x_Usuario", "B", True))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Usuario_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Usuario.Usuario_Id))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            _Query.OrdenBy("A", "Emp_Nombre")
            If _Query.Open Then
                _Eof = _Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Query.MSG_Error, "ListCombo")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates Emp_Cedula alone for _Cols.Emp_Id and leaves Emp_Fecha_Actualizacion and every other
    ''' column unchanged. Its errors are logged under the label Modify.
    ''' </summary>
    Public Function ModifyCedula() As Boolean
        Try
            Dim _Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            _Update.Table = "Empresa"
            _Update.SetValue("Emp_Cedula", New WELVAVEX.AccesoDatos.TValue(_Cols.Cedula))
            _Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If _Update.Execute() Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, _Update.MSG_Error, "Modify")
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns every company, with no user restriction, no filter and no ordering, mapped from the
    ''' aliases such as Cedula and NombComercial. An empty table gives the empty list created at the
    ''' start. A failed Open gives Nothing, and an exception gives Nothing after being logged.
    ''' </summary>
    Public Function Empresa_ListaEcommerce() As List(Of WELVAVEX.AccesoTablas.TRegEmpresa)
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim _List As New List(Of WELVAVEX.AccesoTablas.TRegEmpresa)
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id", "Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Calendario_Id", "Calendario_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre", "Nombre"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Cedula", "Cedula"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Direccion", "Direccion"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Email", "Email"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Fax", "Fax"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Telefono", "Telefono"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Site", "Site"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Mision", "Mision"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Razon_Social", "Razon_Social"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre_Comercial", "NombComercial"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _List = (From _DataRow In _Query.Data.Rows
                             Select New WELVAVEX.AccesoTablas.TRegEmpresa With {
                                 .Emp_Id = _DataRow("Id"),
                                 .Calendario_Id = _DataRow("Calendario_Id"),
                                 .Nombre = _DataRow("Nombre"),
                                 .Cedula = _DataRow("Cedula"),
                                 .Direccion = _DataRow("Direccion"),
                                 .Email = _DataRow("Email"),
                                 .Fax = _DataRow("Fax"),
                                 .Telefono = _DataRow("Telefono"),
                                 .Site = _DataRow("Site"),
                                 .Mision = _DataRow("Mision"),
                                 .Razon_Social = _DataRow("Razon_Social"),
                                 .Nombre_Comercial = _DataRow("NombComercial")
                             }).ToList
                End If
            Else
                _List = Nothing
            End If
            Return _List
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists Id and Nombre of all companies ordered by name, with no Seg_Empresa_x_Usuario
    ''' condition and no Where clause at all, so Usuario does not need to be set. The results go
    ''' into _Data the same way as in List.
    ''' </summary>
    Public Function List_Sin_Usuario(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id", "Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Nombre", "Nombre"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))
            _Query.OrdenBy("A", "Emp_Nombre")
            If _Query.Open Then
                _Eof = _Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, _Query.MSG_Error, "List_Sin_Usuario")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the Empresa row, which comes last in Remove's sequence. Unlike the other Borrar
    ''' helpers it has no Try, so an exception propagates straight to Remove's Catch, which still
    ''' logs it and rolls back.
    ''' </summary>
    Private Function BorrarEmpresa() As Boolean
        Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
        _Delete.Table = "Empresa"
        _Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        If _Delete.Execute() Then
            ' The entry is logged only after a successful Execute, so the log contains just the
            ' deletes that actually ran. Each entry keeps the table name, the generated SQL and
            ' the id.
            _Bitacora.Add("Empresa", _Delete.SQL, _Cols.Emp_Id)
            Return True
        Else
            _MsgError = _Delete.MSG_Error
            Return False
        End If
    End Function
    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols after resetting it, so values from a
    ''' previous record never survive. NULL text columns become empty strings, while Emp_Id and
    ''' Calendario_Id are read without a NULL check. IIf evaluates both branches, which does no harm
    ''' here because reading _Dr twice has no side effect.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim _Dr As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = _Dr("Emp_Id")
        _Cols.Calendario_Id = _Dr("Calendario_Id")
        _Cols.Nombre = IIf(Not IsDBNull(_Dr("Emp_Nombre")), _Dr("Emp_Nombre"), "")
        _Cols.Cedula = IIf(Not IsDBNull(_Dr("Emp_Cedula")), _Dr("Emp_Cedula"), "")
        _Cols.Direccion = IIf(Not IsDBNull(_Dr("Emp_Direccion")), _Dr("Emp_Direccion"), "")
        _Cols.Email = IIf(Not IsDBNull(_Dr("Emp_Email")), _Dr("Emp_Email"), "")
        _Cols.Fax = IIf(Not IsDBNull(_Dr("Emp_Fax")), _Dr("Emp_Fax"), "")
        _Cols.Telefono = IIf(Not IsDBNull(_Dr("Emp_Telefono")), _Dr("Emp_Telefono"), "")
        _Cols.Site = IIf(Not IsDBNull(_Dr("Emp_Site")), _Dr("Emp_Site"), "")
        _Cols.Mision = IIf(Not IsDBNull(_Dr("Emp_Mision")), _Dr("Emp_Mision"), "")
        _Cols.Razon_Social = IIf(Not IsDBNull(_Dr("Emp_Razon_Social")), _Dr("Emp_Razon_Social"), "")
        _Cols.Nombre_Comercial = IIf(Not IsDBNull(_Dr("Emp_Nombre_Comercial")), _Dr("Emp_Nombre_Comercial"), "")
        _Cols.Giro = IIf(Not IsDBNull(_Dr("Emp_Giro")), _Dr("Emp_Giro"), "")
        _Cols.Registro = IIf(Not IsDBNull(_Dr("Emp_Registro")), _Dr("Emp_Registro"), "")
        _Cols.IVA_DL = IIf(Not IsDBNull(_Dr("Emp_Iva_DL")), _Dr("Emp_Iva_DL"), "")
        'Valores que puedo no existir.
        Try
            'Se Coloca primero puesto que puede ser que la columna no exista en la tabla. Evitar Error.
            _Cols.Nivel1_Id = IIf(Not IsDBNull(_Dr("Nivel1_Id")), _Dr("Nivel1_Id"), 0)
            ' Each assignment in this block depends on the one before it. The first column missing
            ' from the row raises an exception, the empty Catch skips the rest, and those fields
            ' keep the defaults Initialize gave them. ListKey selects all five columns, so the
            ' block completes for its results.
            _Cols.Nivel2_Id = IIf(Not IsDBNull(_Dr("Nivel2_Id")), _Dr("Nivel2_Id"), 0)
            _Cols.Emp_Tipo_Establecimiento = IIf(Not IsDBNull(_Dr("Emp_Tipo_Establecimiento")), _Dr("Emp_Tipo_Establecimiento"), "")
            _Cols.Emp_Codigo_Establecimiento_MH = IIf(Not IsDBNull(_Dr("Emp_Codigo_Establecimiento_MH")), _Dr("Emp_Codigo_Establecimiento_MH"), "")
            _Cols.Emp_Actividad_Economica = IIf(Not IsDBNull(_Dr("Emp_Actividad_Economica")), _Dr("Emp_Actividad_Economica"), "")
        Catch ex As Exception
        End Try
        _Dr = Nothing
    End Sub
    ''' <summary>
    ''' Returns MAX(Emp_id) + 1, so a highest id of 7 gives 8. An empty table yields NULL and
    ''' therefore 1. A failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        _Query.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), "Maximo"))
        _Query.From(New WELVAVEX.AccesoDatos.TFrom("Empresa", "A", True))
        If _Query.Open Then
            ' An aggregate without GROUP BY returns exactly one row even on an empty table.
            ' Rows(0) therefore always exists, and only its value needs the NULL check.
            If IsDBNull(_Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(_Query.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Grants pEmp_Id to every user whose Rol_Id equals pRol_Id by inserting one
    ''' Seg_Empresa_x_Usuario row per user. A role with no users counts as success with nothing
    ''' inserted. The first failed insert stops the loop and returns False, leaving the rows already
    ''' written to the caller's transaction, which Insert rolls back.
    ''' </summary>
    Private Function AsociarEmpresaUsuarioRol(ByVal pRol_Id As Integer, ByVal pEmp_Id As Integer) As Boolean
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Seg_Usuario", "A", True))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Rol_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pRol_Id))
            If _Query.Open() Then
                If _Query.RowCount > 0 Then
                    ' One TInsert is reused for all users. Clear runs after each successful
                    ' Execute, before the table and columns are set again for the next user.
                    Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                    For Each _DataRow As DataRow In _Query.Data.Rows
                        _Insert.Table = "Seg_Empresa_x_Usuario"
                        _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
                        _Insert.Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(_DataRow("Usuario_Id")))
                        If _Insert.Execute() Then
                            _Insert.Clear()
                        Else
                            MENSAJES.Save_Msg(Me, _Insert.MSG_Error, "AsociarEmpresaUsuarioRol")
                            _MsgError = _Insert.MSG_Error
                            Return False
                        End If
                    Next
                    Return True
                Else
                    Return True
                End If
            Else
                MENSAJES.Save_Msg(Me, _Query.MSG_Error, "AsociarEmpresaUsuarioRol")
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Walks up the Seg_Rol parent chain from pRol_Id. For each non-zero Rol_Padre, it links all
    ''' users of that parent role, inserts a Seg_Empresa_x_Rol row for the parent, then recurses
    ''' with the parent as the new role. A Rol_Padre of 0 ends the walk with True, and a role
    ''' missing from Seg_Rol returns False. For example, if role 5 has parent 3, role 3 has parent 1
    ''' and role 1 has parent 0, roles 3 and 1 gain the company and their users. The walk relies on
    ''' the chain reaching 0.
    ''' </summary>
    Private Function AsociarEmpresaANivelesSuperiores(ByVal pRol_Id As Integer, ByVal pEmp_Id As Integer) As Boolean
        Try
            Dim _Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Rol_Padre"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Seg_Rol", "A", True))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Rol_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pRol_Id))
            If _Query.Open() Then
                If _Query.RowCount > 0 Then
                    If _Query.Data.Rows(0)("Rol_Padre") <> 0 Then
                        If AsociarEmpresaUsuarioRol(_Query.Data.Rows(0)("Rol_Padre"), pEmp_Id) Then
                            Dim _SegEmpresaXRol As New WELVAVEX.Seguridad.TSegEmpresaXRol(_Transaccion.Conexion)
                            _SegEmpresaXRol.Col.Emp_Id = pEmp_Id
                            _SegEmpresaXRol.Col.Rol_Id = _Query.Data.Rows(0)("Rol_Padre")
                            If Not _SegEmpresaXRol.Insert() Then
                                _MsgError = _SegEmpresaXRol.MSG_Error
                                Return False
                            End If
                            ' Recursion continues from the parent just linked, and the result of
                            ' the deepest level is returned back up the chain.
                            Return AsociarEmpresaANivelesSuperiores(_Query.Data.Rows(0)("Rol_Padre"), pEmp_Id)
                        Else
                            Return False
                        End If
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            Else
                _MsgError = _Query.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Seeds five Exp_Tiempo rows for the new company, with Estatus_Id O, D, F, R and V. Each row
    ''' pairs a Tiempo_Maximo with a Tiempo_Cambio of half that span: for example, 00:15:00 with
    ''' 00:07:30 for D, and 01:00:00 with 00:30:00 for R and V. The first failed Execute throws and
    ''' is caught, returning False with _MsgError set, so Insert rolls back the rows already
    ''' written. BorrarExpTiempo later removes these rows by Emp_Id.
    ''' </summary>
    Private Function Inserta_EXP_Tiempos() As Boolean
        Try
            Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            _Insert.Clear()
            _Insert.Table = "Exp_Tiempo"
            _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            _Insert.Into("Estatus_Id", New WELVAVEX.AccesoDatos.TValue("'O'"))
            _Insert.Into("Tiempo_Nombre", New WELVAVEX.AccesoDatos.TValue("'Despacho'"))
            _Insert.Into("Tiempo_Maximo", New WELVAVEX.AccesoDatos.TValue("'19000101 00:05:00'"))
            _Insert.Into("Tiempo_Cambio", New WELVAVEX.AccesoDatos.TValue("'19000101 00:02:30'"))
            _Insert.Into("Tiempo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If Not _Insert.Execute() Then Throw New Exception(_Insert.MSG_Error)
            _Insert.Clear()
            _Insert.Table = "Exp_Tiempo"
            _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            _Insert.Into("Estatus_Id", New WELVAVEX.AccesoDatos.TValue("'D'"))
            _Insert.Into("Tiempo_Nombre", New WELVAVEX.AccesoDatos.TValue("'Despacho'"))
            _Insert.Into("Tiempo_Maximo", New WELVAVEX.AccesoDatos.TValue("'19000101 00:15:00'"))
            _Insert.Into("Tiempo_Cambio", New WELVAVEX.AccesoDatos.TValue("'19000101 00:07:30'"))
            _Insert.Into("Tiempo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If Not _Insert.Execute() Then Throw New Exception(_Insert.MSG_Error)
            _Insert.Clear()
            _Insert.Table = "Exp_Tiempo"
            _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            _Insert.Into("Estatus_Id", New WELVAVEX.AccesoDatos.TValue("'F'"))
            _Insert.Into("Tiempo_Nombre", New WELVAVEX.AccesoDatos.TValue("'Factura'"))
            _Insert.Into("Tiempo_Maximo", New WELVAVEX.AccesoDatos.TValue("'19000101 00:10:00'"))
            _Insert.Into("Tiempo_Cambio", New WELVAVEX.AccesoDatos.TValue("'19000101 00:05:00'"))
            _Insert.Into("Tiempo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If Not _Insert.Execute() Then Throw New Exception(_Insert.MSG_Error)
            _Insert.Clear()
            _Insert.Table = "Exp_Tiempo"
            _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            _Insert.Into("Estatus_Id", New WELVAVEX.AccesoDatos.TValue("'R'"))
            _Insert.Into("Tiempo_Nombre", New WELVAVEX.AccesoDatos.TValue("'Ruta'"))
            _Insert.Into("Tiempo_Maximo", New WELVAVEX.AccesoDatos.TValue("'19000101 01:00:00'"))
            _Insert.Into("Tiempo_Cambio", New WELVAVEX.AccesoDatos.TValue("'19000101 00:30:00'"))
            _Insert.Into("Tiempo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If Not _Insert.Execute() Then Throw New Exception(_Insert.MSG_Error)
            _Insert.Clear()
            _Insert.Table = "Exp_Tiempo"
            _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            _Insert.Into("Estatus_Id", New WELVAVEX.AccesoDatos.TValue("'V'"))
            _Insert.Into("Tiempo_Nombre", New WELVAVEX.AccesoDatos.TValue("'Venta'"))
            _Insert.Into("Tiempo_Maximo", New WELVAVEX.AccesoDatos.TValue("'19000101 01:00:00'"))
            _Insert.Into("Tiempo_Cambio", New WELVAVEX.AccesoDatos.TValue("'19000101 00:30:00'"))
            _Insert.Into("Tiempo_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If Not _Insert.Execute() Then Throw New Exception(_Insert.MSG_Error)
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Links the new company to the session user's role through Seg_Empresa_x_Rol and to that user
    ''' alone through Seg_Empresa_x_Usuario. Other users who share the role are not added here.
    ''' Users of ancestor roles are added by AsociarEmpresaANivelesSuperiores, and its result
    ''' becomes this method's result.
    ''' </summary>
    Private Function AsociarEmpresaAUsuario() As Boolean
        Try
            Dim _SegEmpresaXRol As New WELVAVEX.Seguridad.TSegEmpresaXRol(_Transaccion.Conexion)
            _SegEmpresaXRol.Col.Emp_Id = _Cols.Emp_Id
            _SegEmpresaXRol.Col.Rol_Id = _Usuario.Rol_Id
            If Not _SegEmpresaXRol.Insert() Then
                _MsgError = _SegEmpresaXRol.MSG_Error
                Return False
            End If
            Dim _SegEmpresaXUsuario As New WELVAVEX.Seguridad.TSegEmpresaXUsuario(_Transaccion.Conexion)
            _SegEmpresaXUsuario.Col.Emp_Id = _Cols.Emp_Id
            _SegEmpresaXUsuario.Col.Usuario_Id = _Usuario.Usuario_Id
            If Not _SegEmpresaXUsuario.Insert() Then
                _MsgError = _SegEmpresaXUsuario.MSG_Error
                Return False
            End If
            Return AsociarEmpresaANivelesSuperiores(_Usuario.Rol_Id, _Cols.Emp_Id)
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes all Parametro rows for _Cols.Emp_Id and logs the statement. Like the other Borrar
    ''' helpers, it returns False with _MsgError set on failure, so Remove can throw that message.
    ''' </summary>
    Private Function BorrarParametrosAsociados() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            _Delete.Table = "Parametro"
            _Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If _Delete.Execute() Then
                _Bitacora.Add("Parametro", _Delete.SQL, _Cols.Emp_Id)
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears all Empresa_Min_Max rows for the company and logs the delete under that table name.
    ''' </summary>
    Private Function BorrarMaxMinAsociados() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            _Delete.Table = "Empresa_Min_Max"
            _Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If _Delete.Execute() Then
                _Bitacora.Add("Empresa_Min_Max", _Delete.SQL, _Cols.Emp_Id)
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes every user's access to the company, which are the rows that List, Lista and
    ''' ListCombo join on.
    ''' </summary>
    Private Function BorrarUsuariosAsociados() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            _Delete.Table = "Seg_Empresa_x_Usuario"
            _Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If _Delete.Execute() Then
                _Bitacora.Add("Seg_Empresa_x_Usuario", _Delete.SQL, _Cols.Emp_Id)
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the Seg_Empresa_x_Rol rows that AsociarEmpresaAUsuario and
    ''' AsociarEmpresaANivelesSuperiores wrote for this company.
    ''' </summary>
    Private Function BorrarRolesAsociados() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            _Delete.Table = "Seg_Empresa_x_Rol"
            _Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If _Delete.Execute() Then
                _Bitacora.Add("Seg_Empresa_x_Rol", _Delete.SQL, _Cols.Emp_Id)
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the Exp_Tiempo rows seeded by Inserta_EXP_Tiempos. They are matched by Emp_Id alone,
    ''' so all five statuses are deleted together.
    ''' </summary>
    Private Function BorrarExpTiempo() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            _Delete.Table = "Exp_Tiempo"
            _Delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            If _Delete.Execute() Then
                _Bitacora.Add("Exp_Tiempo", _Delete.SQL, _Cols.Emp_Id)
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
