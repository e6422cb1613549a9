' Keeps web-shop promotions per company and moves each one through its states. Col holds the
' promotion being worked on: Insert, Modify and Remove read it, and ListKey overwrites it with the
' stored row. Every change of a single promotion goes through Actualiza, which first loads the
' stored row into a separate instance, checks that its state is one of the allowed ones, and only
' then filters the update or delete by Emp_Id and Promocion_Id. The list methods start from
' Consulta, add their own filters and turn the rows into records through Carga and Registro.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Promotions of the web shop (table Eco_Promocion). Estado: "P" pending (new), "A" applied
''' (active), "N" voided, "V" expired.
''' </summary>
Public Class TEcoPromocion
    Inherits TManagerTable

    ''' <summary>
    ''' The promotion being worked on, as set by the caller, or loaded from the database by ListKey.
    ''' </summary>
    Private _Cols As TRegEcoPromocion
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegEcoPromocion
    End Sub

    Public Property Col As TRegEcoPromocion
        Get
            Return _Cols
        End Get
        Set(value As TRegEcoPromocion)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The id is computed per company just before the insert, so Col.Emp_Id must already be
            ' set; for example, with a highest id of 7 for the company, the new promotion gets 8,
            ' and Col keeps that id after the call.
            _Cols.Id = GetNext_Identity()
            Dim Tabla As New TInsert(Me._Transaccion.Conexion)
            Tabla.Table = "Eco_Promocion"
            Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Tabla.Into("Promocion_Id", New TValue(_Cols.Id))
            Tabla.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' A new promotion always starts pending, whatever Col.Estado holds.
            Tabla.Into("Promocion_Estado", New TValue("P"))
            Valores(Tabla)
            If Tabla.Execute = False Then Throw New Exception(Tabla.MSG_Error)
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tabla is late-bound so that one field list serves both TInsert (Into) and TUpdate
    ''' (SetValue); Insert and Modify therefore always write the same set of columns.
    ''' </summary>
    Private Sub Valores(Tabla As Object)
        Dim Campos As New Dictionary(Of String, Object) From {
            {"Promocion_Nombre", _Cols.Nombre}, {"Promocion_Fecha_Inicio", _Cols.Fecha_Inicio},
            {"Promocion_Fecha_Final", _Cols.Fecha_Final}, {"Promocion_Mensaje", _Cols.Mensaje},
            {"Promocion_Imagen", _Cols.Imagen}, {"Usuario_Id", _Cols.Usuario_Id},
            {"Promocion_Terminos_Condiciones", _Cols.Terminos_Condiciones},
            {"Promocion_Terminos_Condiciones_Tipo", _Cols.Terminos_Condiciones_Tipo},
            {"Promocion_LinkRuta", _Cols.LinkRuta}, {"Promocion_LinkTipo", _Cols.LinkTipo},
            {"Promocion_Seccion", _Cols.Seccion}}
        For Each Campo In Campos
            If TypeOf Tabla Is TInsert Then
                Tabla.Into(Campo.Key, New TValue(Campo.Value))
            Else
                Tabla.SetValue(Campo.Key, New TValue(Campo.Value))
            End If
        Next
        If TypeOf Tabla Is TInsert Then
            ' The stamp is the database's Getdate(), passed as a field expression rather than a
            ' value.
            Tabla.Into("Promocion_Fec_Actualizacion", New TField("Getdate()"))
        Else
            Tabla.SetValue("Promocion_Fec_Actualizacion", New TField("Getdate()"))
        End If
    End Sub

    ''' <summary>
    ''' Only a pending promotion can be changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Tabla As New TUpdate(Me._Transaccion.Conexion)
        Tabla.Table = "Eco_Promocion"
        ' Emp_Id, Promocion_Id and the state are not written, so an edit can move a promotion to
        ' another branch but never changes its key or state.
        Tabla.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
        Valores(Tabla)
        ' Actualiza adds the key filter and runs the update only when the stored promotion is
        ' still "P".
        Return Actualiza(Tabla, "P")
    End Function

    ''' <summary>
    ''' Only a pending promotion can be deleted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Tabla As New TDelete(Me._Transaccion.Conexion)
        Tabla.Table = "Eco_Promocion"
        ' The delete has no filter of its own; Actualiza adds Emp_Id and Promocion_Id once it has
        ' confirmed the stored state is "P".
        Return Actualiza(Tabla, "P")
    End Function

    Public Function Anular() As Boolean
        ' Voiding is allowed from pending or applied, so an expired or already voided promotion
        ' cannot be voided.
        Return Cambia_Estado("N", "P", "A")
    End Function

    Public Function Aplicar() As Boolean
        Return Cambia_Estado("A", "P")
    End Function

    Public Function Vence() As Boolean
        ' Only an applied promotion can expire one at a time; Vencidos does the same for a whole
        ' company.
        Return Cambia_Estado("V", "A")
    End Function

    ''' <summary>
    ''' Marks expired every applied promotion of the company whose final date has passed.
    ''' </summary>
    Public Function Vencidos() As Boolean
        Try
            Dim Tabla As New TUpdate(Me._Transaccion.Conexion)
            Tabla.Table = "Eco_Promocion"
            ' A single update with no per-row state check; the filters below limit it to applied
            ' promotions of Col.Emp_Id whose final date is earlier than the database's current
            ' time.
            Tabla.SetValue("Promocion_Estado", New TValue("V"))
            Tabla.SetValue("Promocion_Fec_Actualizacion", New TField("Getdate()"))
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Promocion_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            Tabla.Where(New TField("Promocion_Fecha_Final"), OperadoresFiltros.Menor, New TField("Getdate()"))
            If Tabla.Execute Then Return True
            Save_Msg(Me, Tabla.MSG_Error, "Vencidos")
            _MsgError = Tabla.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Cambia_Estado(pEstado As String, ParamArray pDesde() As String) As Boolean
        Dim Tabla As New TUpdate(Me._Transaccion.Conexion)
        Tabla.Table = "Eco_Promocion"
        Tabla.SetValue("Promocion_Estado", New TValue(pEstado))
        ' A zero Usuario_Id leaves the stored user untouched, so the last user to change the state
        ' is kept only when one is given.
        If _Cols.Usuario_Id <> 0 Then Tabla.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
        Tabla.SetValue("Promocion_Fec_Actualizacion", New TField("Getdate()"))
        Return Actualiza(Tabla, pDesde)
    End Function

    ''' <summary>
    ''' Runs an update or delete of this promotion when its state is one of pDesde; fails with a
    ''' message when the promotion is missing or in another state.
    ''' </summary>
    Private Function Actualiza(Tabla As Object, ParamArray pDesde() As String) As Boolean
        Try
            ' A separate instance is used so that loading the stored row does not overwrite this
            ' instance's Col, which still holds the values to write.
            Dim Actual As New TEcoPromocion(Me._Transaccion.Conexion)
            Actual.Col.Emp_Id = _Cols.Emp_Id
            Actual.Col.Id = _Cols.Id
            ' ListKey fails both when no row matches and when the query fails; either way this
            ' reports that the promotion does not exist.
            If Not Actual.ListKey Then
                _MsgError = "No existe la promocion"
                Return False
            End If
            ' For example, with pDesde {"P", "A"} and a stored state of "V", IndexOf gives -1 and
            ' the message reads "La promocion esta en estado V".
            If Array.IndexOf(pDesde, Actual.Col.Estado) < 0 Then
                _MsgError = "La promocion esta en estado " & Actual.Col.Estado
                Return False
            End If
            ' The key filter is added only after the checks, and Tabla arrives without any filter,
            ' so it must not be run anywhere else.
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Tabla.Execute Then Return True
            Save_Msg(Me, Tabla.MSG_Error, "Actualiza")
            _MsgError = Tabla.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Consulta() As TQuery
        Dim Tabla As New TQuery(Me._Transaccion.Conexion)
        ' Every column is selected because Registro reads most of them by name.
        Tabla.Selected(New TField("A", "*"))
        Tabla.From(New TFrom("Eco_Promocion", "A", True))
        Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Return Tabla
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Tabla As TQuery = Consulta()
            Tabla.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Tabla.Open Then
                If Tabla.RowCount > 0 Then
                    _Eof = False
                    ' The previous data set is cleared so that Record_Load reads the first row of
                    ' this result into _Cols, replacing the caller's values with the stored ones.
                    Clear()
                    _Data.Tables.Add(Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListKey")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Lista(ByVal pEmp_Id As Integer) As List(Of TRegEcoPromocion)
        ' Lista changes Col.Emp_Id, because Consulta filters by it.
        _Cols.Emp_Id = pEmp_Id
        Return Carga(Consulta())
    End Function

    ''' <summary>
    ''' Applied promotions of the branch in Col.Suc_Id whose dates hold today.
    ''' </summary>
    Public Function Lista_Activas() As List(Of TRegEcoPromocion)
        Dim Tabla As TQuery = Consulta()
        ' Filters on Col.Emp_Id and Col.Suc_Id, which the caller must set; the start and final
        ' dates are both compared with the database's current time, inclusive at each end.
        Tabla.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Tabla.Where(New TField("A", "Promocion_Estado"), OperadoresFiltros.Igual, New TValue("A"))
        Tabla.Where(New TField("A", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TField("Getdate()"))
        Tabla.Where(New TField("A", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TField("Getdate()"))
        Return Carga(Tabla)
    End Function

    ''' <summary>
    ''' TipoFiltro 1: names starting with Param.Nombre; 0: the promotion whose id is Param.Nombre.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As ParamFilter) As List(Of TRegEcoPromocion)
        _Cols.Emp_Id = Param.Empresa
        Dim Tabla As TQuery = Consulta()
        If Param.TipoFiltro = TParam.Nombre Then
            Tabla.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
        ElseIf Param.TipoFiltro = TParam.Codigo Then
            Tabla.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
        End If
        Tabla.OrdenBy(New TField("A", "Promocion_Nombre"), TipoOrden.Ascendente)
        Return Carga(Tabla)
    End Function

    Private Function Carga(Tabla As TQuery) As List(Of TRegEcoPromocion)
        Dim _Lista As New List(Of TRegEcoPromocion)
        Try
            ' A failed query or a row that cannot be converted gives whatever has been collected
            ' so far, possibly an empty list, with the error in _MsgError.
            If Tabla.Open Then
                For Each row As DataRow In Tabla.Data.Rows
                    _Lista.Add(Registro(row))
                Next
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Lista")
                _MsgError = Tabla.MSG_Error
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return _Lista
    End Function

    Private Function Registro(row As DataRow) As TRegEcoPromocion
        Dim R As New TRegEcoPromocion
        R.Initialize()
        ' CInt and CDate throw on a DBNull column; Carga and ListKey catch that and report it as
        ' an error.
        R.Emp_Id = CInt(row.Item("Emp_Id"))
        R.Id = CInt(row.Item("Promocion_Id"))
        R.Suc_Id = CInt(row.Item("Suc_Id"))
        R.Nombre = row.Item("Promocion_Nombre").ToString
        R.Fecha_Inicio = CDate(row.Item("Promocion_Fecha_Inicio"))
        R.Fecha_Final = CDate(row.Item("Promocion_Fecha_Final"))
        R.Mensaje = row.Item("Promocion_Mensaje").ToString
        R.Imagen = row.Item("Promocion_Imagen").ToString
        R.Estado = row.Item("Promocion_Estado").ToString
        R.Usuario_Id = CInt(row.Item("Usuario_Id"))
        R.Fec_Actualizacion = CDate(row.Item("Promocion_Fec_Actualizacion"))
        R.Terminos_Condiciones = row.Item("Promocion_Terminos_Condiciones").ToString
        R.Terminos_Condiciones_Tipo = CInt(row.Item("Promocion_Terminos_Condiciones_Tipo"))
        R.LinkRuta = row.Item("Promocion_LinkRuta").ToString
        R.LinkTipo = CInt(row.Item("Promocion_LinkTipo"))
        R.Seccion = CInt(row.Item("Promocion_Seccion"))
        Return R
    End Function

    Protected Overrides Sub Record_Load()
        ' Assumes ListKey has just put a result with at least one row into _Data.
        _Cols = Registro(_Data.Tables(0).Rows(0))
    End Sub

    ''' <summary>
    ''' One above the highest Promocion_Id of the company; 1 for the first.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Tabla As New TQuery(Me._Transaccion.Conexion)
        Tabla.Selected(New TMax(New TField("A", "Promocion_Id"), "Maximo"))
        Tabla.From(New TFrom("Eco_Promocion", "A", True))
        Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ' A failed query also gives 1, just as a company with no promotions does, when MAX comes
        ' back as DBNull.
        If Tabla.Open AndAlso Not IsDBNull(Tabla.Data.Rows(0).Item("Maximo")) Then
            Return Tabla.Data.Rows(0).Item("Maximo") + 1
        End If
        Return 1
    End Function

End Class
