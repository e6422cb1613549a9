' Loads dashboard branch data into the Sucursal table as an update-or-insert. Sucursal_Inserta
' walks the list and places each record in _Cols. It then runs Modify, an UPDATE by Emp_Id and
' Suc_Id whose values come from Valores. Insert runs only when that update touched no row, which
' Modify reports through _RowAfected. ListKey reads one branch back into Col, using defaults for
' null or absent columns. Remove and List answer True without touching the database.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

''' <summary>
''' Branch rows (table Sucursal) for the dashboard. The batch load updates each branch of the list
''' by company and branch id and inserts the ones not there yet.
''' </summary>
Public Class TDashSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As New TRegSucursalDash

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegSucursalDash
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegSucursalDash)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' pSql is typed Object, so these SetValue calls are late-bound and compile only with Option
    ''' Strict Off. Here only Modify calls it, passing a TUpdate.
    ''' </summary>
    Private Sub Valores(ByVal pSql As Object)
        ' Emp_Id and Suc_Id are not set because they form the key in Modify's Where. Insert lists
        ' the same non-key columns itself, so a new column has to be added in both places.
        pSql.SetValue("Suc_Nombre", New TValue(_Cols.Nombre))
        pSql.SetValue("Cadena_Id", New TValue(_Cols.Cadena_Id))
        pSql.SetValue("Zona_Id", New TValue(_Cols.Zona_Id))
        pSql.SetValue("Nivel1_Id", New TValue(_Cols.Nivel1_Id))
        pSql.SetValue("Nivel2_Id", New TValue(_Cols.Nivel2_Id))
        pSql.SetValue("Nivel3_Id", New TValue(_Cols.Nivel3_Id))
        pSql.SetValue("Suc_Direccion", New TValue(_Cols.Direccion))
        pSql.SetValue("Suc_Email", New TValue(_Cols.Email))
        pSql.SetValue("Suc_Fax", New TValue(_Cols.Fax))
        pSql.SetValue("Suc_Telefono", New TValue(_Cols.Telefono))
        pSql.SetValue("Suc_Cedi", New TValue(_Cols.Cedi))
        pSql.SetValue("Suc_Activo", New TValue(_Cols.Activo))
        pSql.SetValue("Suc_Fec_Actualizacion", New TValue(Now))
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)
            Sql.Table = "Sucursal"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Sql.Into("Suc_Nombre", New TValue(_Cols.Nombre))
            Sql.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Sql.Into("Zona_Id", New TValue(_Cols.Zona_Id))
            Sql.Into("Nivel1_Id", New TValue(_Cols.Nivel1_Id))
            Sql.Into("Nivel2_Id", New TValue(_Cols.Nivel2_Id))
            Sql.Into("Nivel3_Id", New TValue(_Cols.Nivel3_Id))
            Sql.Into("Suc_Direccion", New TValue(_Cols.Direccion))
            Sql.Into("Suc_Email", New TValue(_Cols.Email))
            Sql.Into("Suc_Fax", New TValue(_Cols.Fax))
            Sql.Into("Suc_Telefono", New TValue(_Cols.Telefono))
            Sql.Into("Suc_Cedi", New TValue(_Cols.Cedi))
            Sql.Into("Suc_Activo", New TValue(_Cols.Activo))
            ' The stamp is taken from the local clock at call time, as in Valores, so both paths
            ' of the batch load stamp alike.
            Sql.Into("Suc_Fec_Actualizacion", New TValue(Now))
            If Sql.Execute Then Return True
            Call Save_Msg(Me, Sql.MSG_Error, "Insert")
            _MsgError = Sql.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the branch by company and branch id; True with no row matched lets the batch load
    ''' insert it (RowAfected = 0).
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)
            Sql.Table = "Sucursal"
            Valores(Sql)
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If Sql.Execute Then
                ' _RowAfected is updated only when Execute succeeds; 0 means no branch matched.
                ' Example: an existing branch 3 gives 1 and no insert follows, while a new branch
                ' 7 gives 0 and Insert then adds it.
                _RowAfected = Sql.RowAfected
                Return True
            End If
            Call Save_Msg(Me, Sql.MSG_Error, "Modify")
            _MsgError = Sql.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modify writes this and Sucursal_Inserta reads it right after, so the two calls must stay in
    ''' that order for each entry.
    ''' </summary>
    Private _RowAfected As Long

    Public Overrides Function Remove() As Boolean
        ' Answers True without issuing any delete, so branches left out of a batch stay in the
        ' table.
        Return True
    End Function

    ''' <summary>
    ''' Loads Col with the branch of Col.Emp_Id and Col.Suc_Id; False when it is not there.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TAsterisco())
            Sql.From(New TFrom("Sucursal", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If Not Sql.Open Then
                _MsgError = Sql.MSG_Error
                Return False
            End If
            ' When no row is found, the method answers False and leaves both _MsgError and Col as
            ' they were.
            If Sql.RowCount = 0 Then Return False
            Dim Fila As DataRow = Sql.Data.Rows(0)
            ' Leer falls back to the default when the column is missing from the result or holds
            ' null, so the SELECT * may lack columns. Example: a null Suc_Fax gives "", and a
            ' missing Suc_Cedi column gives False.
            Dim Leer = Function(pCampo As String, pDefecto As Object) If(Fila.Table.Columns.Contains(pCampo) AndAlso Not IsDBNull(Fila(pCampo)), Fila(pCampo), pDefecto)
            ' The key fields of Col are kept as the caller set them; only the non-key fields are
            ' overwritten from the row.
            _Cols.Nombre = Leer("Suc_Nombre", "")
            _Cols.Cadena_Id = Leer("Cadena_Id", 0)
            _Cols.Zona_Id = Leer("Zona_Id", 0)
            _Cols.Nivel1_Id = Leer("Nivel1_Id", 0)
            _Cols.Nivel2_Id = Leer("Nivel2_Id", 0)
            _Cols.Nivel3_Id = Leer("Nivel3_Id", 0)
            _Cols.Direccion = Leer("Suc_Direccion", "")
            _Cols.Email = Leer("Suc_Email", "")
            _Cols.Fax = Leer("Suc_Fax", "")
            _Cols.Telefono = Leer("Suc_Telefono", "")
            _Cols.Cedi = Leer("Suc_Cedi", False)
            _Cols.Activo = Leer("Suc_Activo", False)
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        ' Answers True without running a query, so no branch list is loaded through this method.
        Return True
    End Function

    ''' <summary>
    ''' Updates each branch of the list, inserting the ones not there yet. The first failure stops
    ''' the loop.
    ''' </summary>
    Function Sucursal_Inserta(ByVal pLista As Generic.List(Of TRegSucursalDash)) As Boolean
        Try
            For Each fila As TRegSucursalDash In pLista
                ' Each entry becomes _Cols in turn, so after the loop Col holds the last entry, or
                ' the one that failed.
                _Cols = fila
                ' Modify must run first because it sets _RowAfected for the Insert check. No
                ' transaction is opened here, so entries saved before a failure stay saved.
                If Not Modify() Then Throw New Exception(Me.MSG_Error)
                If _RowAfected = 0 AndAlso Not Insert() Then Throw New Exception(Me.MSG_Error)
            Next
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        ' Only resets Col; ListKey fills Col directly and does not call Record_Load.
        _Cols.Initialize()
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' Answers 0. Insert writes Suc_Id from Col, so none of the shown methods uses a generated
        ' identity.
        Return 0
    End Function

End Class
