' Keeps the quantity ranges of a company's volume promotion in the Promocion_Volumen_Rango table,
' where each row holds a start quantity, an end quantity and a percentage. Every operation reads
' the current record from _Cols, which is exposed as Col, and runs its statement on the connection
' of the inherited _Transaccion. The insert methods take a new Rango_Id from GetNext_Identity,
' which counts only within Col's Emp_Id and Promocion_Id, so both must be set before inserting.
' Insert writes an SQL log entry before the row, while Promocion_Volumen_Agrega_Rango inserts
' without logging. Failures are reported through Save_Msg, _MsgError and a False or Nothing result
' rather than by raising.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Torverix
Imports WELVAVEX.Parametros
Imports WELVAVEX.Precio
Imports WELVAVEX.Seguridad

Public Class TPromocionVolumenRango
    Inherits TManagerTable

    ''' <summary>
    ''' The record that Insert, the add and delete methods and GetNext_Identity read, and that
    ''' Record_Load fills; assigning Col replaces the whole record rather than copying fields into
    ''' it.
    ''' </summary>
    Dim _Cols As New TRegPromocionVolumenRango
    ''' <summary>
    ''' A new log object is created on each call to Bitacora_sql, so this field only refers to the
    ''' last entry written.
    ''' </summary>
    Dim _Bitacora As TBitacoraSQL

    '-----------------------------Table Conexion
    Public Sub New(ByVal pConexion As Acceso_Generico)
        ' Statements built below use _Transaccion.Conexion, so they share whatever transaction the
        ' base class holds for this connection.
        MyBase.new(pConexion)
    End Sub

    '----------------------------Property Columns
    Public Property Col() As TRegPromocionVolumenRango
        Get
            Return _Cols
        End Get
        Set(Value As TRegPromocionVolumenRango)
            _Cols = Value
        End Set
    End Property

    ''' <summary>The condition that names the range being inserted, as the SQL log keeps it.</summary>
    Private Function Condicion_Insertar() As String
        ' With Emp_Id 3, Promocion_Id 7 and Rango_Id 2 in Col, this gives "Emp_Id = 3 AND
        ' Promocion_Id = 7 AND Rango_Id = 2", using whatever Rango_Id Col holds at the time of the
        ' call.
        Return "Emp_Id = " & _Cols.Emp_Id & " AND Promocion_Id = " & _Cols.Promocion_Id & " AND Rango_Id = " & _Cols.Rango_Id
    End Function

    ''' <summary>Writes pSql to the SQL log under this table and the range's company; raises when it fails.</summary>
    Private Sub Bitacora_sql(ByVal pSql As String)
        _Bitacora = New TBitacoraSQL()
        _Bitacora.Concepto = Me.GetType().Name
        ' The arguments are the table name, the logged text and the company the entry belongs to.
        _Bitacora.Add("Promocion_Volumen_Rango", pSql, _Cols.Emp_Id)
        If Not _Bitacora.Guardar() Then Throw New Exception(_Bitacora.MSG_Error)
    End Sub

    '----------------------------Functions Update, Insert, Updated
    Public Overrides Function Insert() As Boolean
        Try
            ' Logging comes first, so if Guardar fails the exception reaches the catch below, the
            ' method returns False, and no row is inserted.
            Call Bitacora_sql(Condicion_Insertar())

            Dim _sInsert As New TInsert(_Transaccion.Conexion)

            ' The new number is written back into Col, so after a successful insert the caller can
            ' read the assigned Rango_Id; with ranges 1 and 2 already present it becomes 3.
            Col.Rango_Id = Me.GetNext_Identity()
            _sInsert.Table = "Promocion_Volumen_Rango"
            _sInsert.Into("Emp_Id", New TValue(Col.Emp_Id))
            _sInsert.Into("Promocion_Id", New TValue(Col.Promocion_Id))
            _sInsert.Into("Rango_Id", New TValue(Col.Rango_Id))
            _sInsert.Into("Rango_Cantidad", New TValue(Col.Rango_Cantidad))
            _sInsert.Into("Rango_Cantidad_Final", New TValue(Col.Rango_Cantidad_Final))
            _sInsert.Into("Rango_Porcentaje", New TValue(Col.Rango_Porcentaje))
            ' The update stamp comes from the application's local clock, not from the database
            ' server.
            _sInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now))

            If _sInsert.Execute() Then
                Return True
            Else
                ' A failed Execute is recorded with "Insert" as the source, and its message is
                ' copied to _MsgError for the caller.
                Save_Msg(Me, _sInsert.MSG_Error, "Insert")
                _MsgError = _sInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' On an exception, Modify and Remove roll back the shared transaction, whereas Insert
            ' leaves that to its caller.
            _Transaccion.RollBack()
            Return (False)
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return (False)
        End Try
    End Function

    '----------------------------Functions Selected
    Public Overrides Function ListKey() As Boolean
        Try

            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return (False)
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return (False)
        End Try
    End Function

    '<Promocion><!Promocion Volumen!><ID:101>
    'FUNCIONES DE ADMINISTRACION DE RANGOS DE LAS PROMOCIONES VOLUMEN

    'Realiza las funciones de inserción del nuevo rango de venta
    Public Function Promocion_Volumen_Agrega_Rango() As Boolean
        ' The result stays True unless the catch clears it, so any failure below, including a
        ' failed Execute, makes the method return False.
        Dim _Return As Boolean = True
        Try

            Dim _sInsert As New TInsert(_Transaccion.Conexion)

            ' Uses the same numbering rule as Insert, scoped to Col's company and promotion.
            Col.Rango_Id = GetNext_Identity()
            _sInsert.Table = "Promocion_Volumen_Rango"
            _sInsert.Into("Emp_Id", New TValue(Col.Emp_Id))
            _sInsert.Into("Promocion_Id", New TValue(Col.Promocion_Id))
            _sInsert.Into("Rango_Id", New TValue(Col.Rango_Id))
            _sInsert.Into("Rango_Cantidad", New TValue(Col.Rango_Cantidad))
            _sInsert.Into("Rango_Cantidad_Final", New TValue(Col.Rango_Cantidad_Final))
            _sInsert.Into("Rango_Porcentaje", New TValue(Col.Rango_Porcentaje))
            _sInsert.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            ' A failed Execute is turned into an exception so that it follows the same reporting
            ' path as an unexpected error.
            If Not _sInsert.Execute Then
                Throw New Exception(_sInsert.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Return = False
        End Try
        Return _Return
    End Function

    'Obtiene la propiedad de los rangos de una promoción
    Public Function Promocion_Volumen_Lista_Rangos(ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As System.Collections.Generic.List(Of TRegPromocionVolumenRango)
        Dim _Return As Boolean = True
        Try

            ' The caller gets an empty list when the promotion has no ranges, and Nothing when the
            ' query cannot open or throws, so the two cases must be told apart.
            Dim _Lista As New List(Of TRegPromocionVolumenRango)
            Dim _sQuery As New TQuery(_Transaccion.Conexion)
            'Seleccionar columnas
            _sQuery.Selected(New TField("A", "Consecutivo"))
            _sQuery.Selected(New TField("A", "Promocion_Id"))
            _sQuery.Selected(New TField("A", "Rango_Id"))
            _sQuery.Selected(New TField("A", "Rango_Cantidad"))
            _sQuery.Selected(New TField("A", "Rango_Cantidad_Final"))
            _sQuery.Selected(New TField("A", "Rango_Porcentaje"))
            'Identificar la tabla
            _sQuery.From(New TFrom("Promocion_Volumen_Rango", "A", True))
            'Filtrar
            _sQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _sQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(pPromocion_Id))
            'Ordenar
            _sQuery.OrdenBy(New TField("A", "Rango_Cantidad"), TipoOrden.Ascendente)
            If _sQuery.Open Then
                If _sQuery.RowCount > 0 Then
                    ' Each selected row becomes a new record; Emp_Id is not in the select list, so
                    ' the mapping leaves it unset in the returned records.
                    _Lista = (From A As Object In _sQuery.Data.Rows
                             Select New TRegPromocionVolumenRango With {.Consecutivo = A("Consecutivo"),
                                                                        .Promocion_id = A("Promocion_Id"),
                                                                        .Rango_Id = (A("Rango_Id")),
                                                                        .Rango_Cantidad = A("Rango_Cantidad"),
                                                                        .Rango_Cantidad_Final = A("Rango_Cantidad_Final"),
                                                                        .Rango_Porcentaje = A("Rango_Porcentaje")}).ToList
                End If
            Else
                _Lista = Nothing
            End If
            Return _Lista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    'PRocedimiento encargado de eliminar un rango de los aceptados para venta
    Public Function Promocion_Volumen_Elimina_Rango() As Boolean
        Dim _Return As Boolean = True
        Try


            Dim _sDelete As New TDelete(_Transaccion.Conexion)

            ' The three conditions select one range by company, promotion and range number, all
            ' taken from Col, which must be filled before the call.
            _sDelete.Table = "Promocion_Volumen_Rango"
            _sDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
            _sDelete.Where(New TField("Promocion_Id"), OperadoresFiltros.Igual, New TValue(Col.Promocion_Id))
            _sDelete.Where(New TField("Rango_Id"), OperadoresFiltros.Igual, New TValue(Col.Rango_Id))

            If Not _sDelete.Execute Then
                Throw New Exception(_sDelete.MSG_Error)
            End If

        Catch ex As Exception
            ' The source is recorded under the method's own name instead of the exception's
            ' source.
            Save_Msg(Me, ex.Message, "Promocion_Volumen_Elimina_Rango")
            _MsgError = ex.Message
            _Return = False
        End Try
        Return _Return
    End Function
    ''' <summary>
    ''' Loads the first row of the first table of the inherited _Data into _Cols; Initialize runs
    ''' first, so fields not read here keep their reset values. _Data must hold at least one row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Promocion_Id = .Item("Promocion_Id")
            _Cols.Rango_Id = .Item("Rango_Id")
            _Cols.Rango_Cantidad = .Item("Rango_Cantidad")
            _Cols.Rango_Cantidad_Final = .Item("Rango_Cantidad_FInal")
            _Cols.Rango_Porcentaje = .Item("Rango_Porcentaje")
        End With
    End Sub

    ''' <summary>
    ''' Next range number within one company and promotion: the highest Rango_Id plus one, for
    ''' example existing 1, 2 and 5 give 6. With no ranges MAX is NULL and 1 is returned. A
    ''' query that cannot open raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _sQuery As New TQuery(_Transaccion.Conexion)
        ' MAX is taken only over the rows of one company and promotion, so each promotion numbers
        ' its ranges independently.
        _sQuery.Selected(New TMax(New TField("A", "Rango_Id"), "Maximo"))
        _sQuery.From(New TFrom("Promocion_Volumen_Rango", "A", True))
        _sQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _sQuery.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
        If _sQuery.Open Then
            If IsDBNull(_sQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' The column value is an Object, so the addition is late-bound, and the result is
                ' converted to Long on return.
                Return (_sQuery.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            Throw New Exception(_sQuery.MSG_Error)
        End If
    End Function

End Class
