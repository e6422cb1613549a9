' Keeps the rows of Monedero_Plan in step with Col and stores each plan's article list through
' TListaPlan. Insert and Modify share the column mapping in Valores and then rewrite the article
' list through Guardar_Lista. Anular and Vence each change one column through Cambiar. Remove
' refuses to delete while Monedero_Tarjetas still holds cards for the plan. Reads go through
' Lista_x_TipoPLan, which maps each row with Fila and works out a status letter. Every statement
' runs on the inherited transaction's connection, so a plan and its article list are written on
' the same connection.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Namespace WELVAVEX.PlanLealtad
    ''' <summary>
    ''' The loyalty plans (wallet, gift card, points...) of table Monedero_Plan, keyed by Emp_Id and
    ''' Monedero_Id. Col holds the plan; its article list (Tipo_Lista_Monedero) is kept through
    ''' TListaPlan.
    ''' </summary>
    Public Class TMonederoPlanLealtad
        Inherits TManagerTable

        ''' <summary>
        ''' Col is the source of every written value and also supplies the key (Emp_Id, Monedero_Id)
        ''' for every update, delete and card check.
        ''' </summary>
        Private _Cols As New TRegMonederoPlanLealtad

        Public Property Col() As TRegMonederoPlanLealtad
            Get
                Return _Cols
            End Get
            Set(ByVal Value As TRegMonederoPlanLealtad)
                _Cols = Value
            End Set
        End Property

        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Overrides Function Insert() As Boolean
            Try
                Dim MQuery As New TInsert(_Transaccion.Conexion)
                MQuery.Table = "Monedero_Plan"
                ' The new key is computed before the insert and written back into Col. That lets
                ' Guardar_Lista, and the caller afterwards, use the Monedero_Id just assigned.
                _Cols.Monedero_Id = GetNext_Identity()
                MQuery.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                MQuery.Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
                ' Valores adds the remaining data columns, the same set Modify overwrites.
                Valores(MQuery)
                If Not MQuery.Execute() Then
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "Insert")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If
                ' The plan row has already been executed when the list is saved. If the list
                ' fails, Insert returns False, and undoing the plan row is left to the caller's
                ' transaction.
                Return Guardar_Lista()
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        Public Overrides Function Modify() As Boolean
            Try
                Dim MQuery As New TUpdate(_Transaccion.Conexion)
                MQuery.Table = "Monedero_Plan"
                ' Valores sets every data column, including Monedero_Fec_Actualizacion = Now.
                ' Modify therefore overwrites all columns from Col, not only the ones that
                ' changed.
                Valores(MQuery)
                MQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                MQuery.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If Not MQuery.Execute Then
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "Modify")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If
                Return Guardar_Lista()
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        Public Overrides Function Remove() As Boolean
            Try
                ' The card check runs before the delete. A card query that fails to open counts as
                ' "no cards".
                If Tiene_Tarjetas() Then
                    _MsgError = "El plan tiene tarjetas asignadas, no se puede eliminar."
                    Return False
                End If
                ' Only the plan row is deleted here; Remove does not call TListaPlan.
                Dim MQuery As New TDelete(_Transaccion.Conexion)
                MQuery.Table = "Monedero_Plan"
                MQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                MQuery.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If MQuery.Execute Then Return True
                Metodos.Save_Msg(Me, MQuery.MSG_Error, "Remove")
                _MsgError = MQuery.MSG_Error
                Return False
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Anular leaves the plan inactive (Monedero_Estado = 0).
        ''' </summary>
        Public Function Anular() As Boolean
            ' Cambiar also stamps Monedero_Fec_Actualizacion with Now alongside the changed
            ' column.
            Return Cambiar("Monedero_Estado", New TValue(False), "Anular")
        End Function

        ''' <summary>
        ''' Vence ends the plan today (Monedero_Hasta = today).
        ''' </summary>
        Public Function Vence() As Boolean
            ' Today has no time part, so Fila still reports the plan as "A" for the rest of today.
            ' It reports "V" from tomorrow on, because expiry needs Fecha_Final < Today.
            Return Cambiar("Monedero_Hasta", New TValue(Today), "Vence")
        End Function

        Public Function Lista(ByVal pEmp_Id As Integer) As List(Of TRegMonederoPlanLealtad)
            ' A type of -1 turns off the type filter, and the articles are not loaded.
            Return Lista_x_TipoPLan(pEmp_Id, -1, False)
        End Function

        ''' <summary>
        ''' The plans of the company of type pTipoPlan_Id (all types when it is negative); with
        ''' pConArticulos each plan carries its articles.
        ''' </summary>
        Public Function Lista_x_TipoPLan(ByVal pEmp_Id As Integer, ByVal pTipoPlan_Id As Integer, ByVal pConArticulos As Boolean) As List(Of TRegMonederoPlanLealtad)
            Try
                Dim MReturn As New List(Of TRegMonederoPlanLealtad)
                Dim MQuery As New TQuery(_Transaccion.Conexion)
                MQuery.Selected(New TField("A", "*"))
                MQuery.From(New TFrom("Monedero_Plan", "A", True))
                MQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                ' Only negative values skip the filter, so type 0 is a valid filter.
                If pTipoPlan_Id >= 0 Then MQuery.Where(New TField("A", "Monedero_Tipo"), OperadoresFiltros.Igual, New TValue(pTipoPlan_Id))
                MQuery.OrdenBy(New TField("A", "Monedero_Id"), TipoOrden.Ascendente)
                If Not MQuery.Open Then
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "Lista")
                    _MsgError = MQuery.MSG_Error
                    Return Nothing
                End If
                ' One TListaPlan instance serves every row. It runs an extra query per plan, but
                ' only when pConArticulos is True.
                Dim Articulos As New TListaPlan(_Transaccion.Conexion)
                For Each MRow As DataRow In MQuery.Data.Rows
                    Dim Reg As TRegMonederoPlanLealtad = Fila(MRow)
                    If pConArticulos Then Reg.Tipo_Lista_Monedero = Articulos.ArticulosPlan_Lista(Reg.Emp_Id, Reg.Monedero_Id)
                    MReturn.Add(Reg)
                Next
                Return MReturn
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' MQuery is typed Object so the same mapping can feed both TInsert.Into and
        ''' TUpdate.SetValue. Anything that is not a TInsert is cast to TUpdate, so passing any
        ''' other type fails that cast. Tipo is stored through CInt.
        ''' </summary>
        Private Sub Valores(ByVal MQuery As Object)
            Dim Columnas As New Dictionary(Of String, Object) From {
                {"Monedero_Tipo", CInt(_Cols.Tipo)}, {"Monedero_Nombre", _Cols.Nombre},
                {"Monedero_Desde", _Cols.Fecha_Inicio}, {"Monedero_Hasta", _Cols.Fecha_Final},
                {"Monedero_Limite_Uso", _Cols.Fecha_Limite_Uso}, {"Monedero_Estado", _Cols.Activo},
                {"Monedero_Dias_Vigencia", _Cols.Dias_Vigencia}, {"Monedero_Monto_Minimo", _Cols.Monto_Minimo},
                {"Monedero_Monto_Maximo_Acumulado", _Cols.Monto_Maximo}, {"Monedero_Acum_Sig_Compra", _Cols.Acumula_Siguiente_Compra},
                {"Monedero_Activacion_Site", _Cols.Activacion_Site}, {"Monedero_Permite_Recarga", _Cols.Permite_Recarga},
                {"Monedero_Permite_Acumular", _Cols.Permite_Acumular}, {"Monedero_Usuario_Id", _Cols.Usuario_Id},
                {"Monedero_Fec_Actualizacion", Now}}
            For Each Columna As KeyValuePair(Of String, Object) In Columnas
                If TypeOf MQuery Is TInsert Then
                    CType(MQuery, TInsert).Into(Columna.Key, New TValue(Columna.Value))
                Else
                    CType(MQuery, TUpdate).SetValue(Columna.Key, New TValue(Columna.Value))
                End If
            Next
        End Sub

        Private Function Guardar_Lista() As Boolean
            ' When the list is Nothing, the stored article list is left untouched and the plan
            ' counts as saved. An empty but non-Nothing list still runs the delete, followed by an
            ' insert with no rows.
            If _Cols.Tipo_Lista_Monedero Is Nothing Then Return True
            Dim Lista As New TListaPlan(_Transaccion.Conexion)
            Lista.Col.Emp_Id = _Cols.Emp_Id
            Lista.Col.Monedero_Id = _Cols.Monedero_Id
            Lista.Col.Tipo_Lista = "Articulos"
            For Each Reg As TRegListaPlan In _Cols.Tipo_Lista_Monedero
                Reg.Emp_Id = _Cols.Emp_Id
                Reg.Monedero_Id = _Cols.Monedero_Id
            Next
            ' Delete-then-insert replaces the whole list. AndAlso skips the insert if the delete
            ' fails. The error is taken from TListaPlan's MSG_Error and is not logged again here.
            If Lista.Remove_X_Monedero() AndAlso Lista.ArticuloPlan_Insert_Lista(_Cols.Tipo_Lista_Monedero) Then Return True
            _MsgError = Lista.MSG_Error
            Return False
        End Function

        Private Function Cambiar(ByVal pColumna As String, ByVal pValor As TValue, ByVal pOrigen As String) As Boolean
            Try
                Dim MQuery As New TUpdate(_Transaccion.Conexion)
                MQuery.Table = "Monedero_Plan"
                MQuery.SetValue(pColumna, pValor)
                MQuery.SetValue("Monedero_Fec_Actualizacion", New TValue(Now))
                MQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                MQuery.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If MQuery.Execute Then Return True
                Metodos.Save_Msg(Me, MQuery.MSG_Error, pOrigen)
                _MsgError = MQuery.MSG_Error
                Return False
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        Private Function Tiene_Tarjetas() As Boolean
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TField("A", "MonederoTarj_Id"))
            MQuery.From(New TFrom("Monedero_Tarjetas", "A", True))
            MQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MQuery.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
            ' Only existence matters: one card row is enough to return True.
            Return MQuery.Open AndAlso MQuery.RowCount > 0
        End Function

        Private Function Fila(ByVal MRow As DataRow) As TRegMonederoPlanLealtad
            Dim Reg As New TRegMonederoPlanLealtad
            Reg.Initialize()
            ' Both key columns are read without DBNull checks. The other columns are copied only
            ' when not null, so a null keeps the value set by Initialize.
            Reg.Emp_Id = MRow("Emp_Id")
            Reg.Monedero_Id = MRow("Monedero_Id")
            If Not IsDBNull(MRow("Monedero_Tipo")) Then Reg.Tipo = MRow("Monedero_Tipo")
            If Not IsDBNull(MRow("Monedero_Nombre")) Then Reg.Nombre = MRow("Monedero_Nombre")
            If Not IsDBNull(MRow("Monedero_Desde")) Then Reg.Fecha_Inicio = MRow("Monedero_Desde")
            If Not IsDBNull(MRow("Monedero_Hasta")) Then Reg.Fecha_Final = MRow("Monedero_Hasta")
            If Not IsDBNull(MRow("Monedero_Limite_Uso")) Then Reg.Fecha_Limite_Uso = MRow("Monedero_Limite_Uso")
            If Not IsDBNull(MRow("Monedero_Estado")) Then Reg.Activo = MRow("Monedero_Estado")
            If Not IsDBNull(MRow("Monedero_Dias_Vigencia")) Then Reg.Dias_Vigencia = MRow("Monedero_Dias_Vigencia")
            If Not IsDBNull(MRow("Monedero_Monto_Minimo")) Then Reg.Monto_Minimo = MRow("Monedero_Monto_Minimo")
            If Not IsDBNull(MRow("Monedero_Monto_Maximo_Acumulado")) Then Reg.Monto_Maximo = MRow("Monedero_Monto_Maximo_Acumulado")
            If Not IsDBNull(MRow("Monedero_Acum_Sig_Compra")) Then Reg.Acumula_Siguiente_Compra = MRow("Monedero_Acum_Sig_Compra")
            If Not IsDBNull(MRow("Monedero_Activacion_Site")) Then Reg.Activacion_Site = MRow("Monedero_Activacion_Site")
            If Not IsDBNull(MRow("Monedero_Permite_Recarga")) Then Reg.Permite_Recarga = MRow("Monedero_Permite_Recarga")
            If Not IsDBNull(MRow("Monedero_Permite_Acumular")) Then Reg.Permite_Acumular = MRow("Monedero_Permite_Acumular")
            If Not IsDBNull(MRow("Monedero_Fec_Actualizacion")) Then Reg.Fec_Actualizacion = MRow("Monedero_Fec_Actualizacion")
            ' The status letter is worked out as follows. Inactive gives "N". Active with
            ' Fecha_Final set and earlier than today gives "V". Any other case gives "A". For
            ' example, an active plan that ended yesterday gives "V", and an active plan with no
            ' end date gives "A".
            Reg.Estado = If(Reg.Activo, If(Reg.Fecha_Final <> Nothing AndAlso Reg.Fecha_Final < Today, "V", "A"), "N")
            Return Reg
        End Function

        Protected Overrides Function GetNext_Identity() As Long
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TMax(New TField("A", "Monedero_Id"), "Maximo"))
            MQuery.From(New TFrom("Monedero_Plan", "A", True))
            MQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If Not MQuery.Open Then Throw New Exception(MQuery.MSG_Error)
            ' The key is the company's highest Monedero_Id plus one, so existing 1, 2 and 5 give
            ' 6. SQL MAX over no rows returns null, so a company's first plan gets 1.
            If Not IsDBNull(MQuery.Data.Rows(0)("Maximo")) Then Return MQuery.Data.Rows(0)("Maximo") + 1
            Return 1
        End Function
    End Class
End Namespace
