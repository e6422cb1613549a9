' Keeps the supplier tax classifications of the Proveedor_Clasificacion table, one company
' (Emp_Id) at a time, using the statement builders from AccesoTablas on the inherited
' transaction's connection. The _Cols record is the shared state: callers fill it before Insert,
' Modify, Remove or ListKey, and ListKey refills it from the database through Record_Load. The
' Boolean methods do not throw; on failure they log through Save_Msg, keep the text in _MsgError
' and return False. List leaves Id and Nombre rows in _Data for browsing, while Lista returns the
' same rows as record objects.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos


Public Class TProveedorClasificacion

    Inherits TManagerTable
    ''' <summary>
    ''' Working record read by every statement in the class; swapping it through Col changes the key
    ''' and values that later calls use.
    ''' </summary>
    Private _Cols As New TRegProveedorClasificacion

    'Constructor de la clase, requiere una conexion, que inicializa localmente.
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overloads Property Col() As TRegProveedorClasificacion
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegProveedorClasificacion)
            _Cols = Value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Try
            Dim Sqlst As New TInsert(Me._Transaccion.Conexion)
            Sqlst.Table = "Proveedor_Clasificacion"

            ' The new key is computed from _Cols.Emp_Id, so Emp_Id must be set before Insert; the
            ' value stays in _Cols so the caller can read it afterwards (highest existing 7 gives
            ' 8).
            _Cols.Clasificacion_Id = GetNext_Identity()

            Sqlst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sqlst.Into("Clasificacion_Id", New TValue(_Cols.Clasificacion_Id))
            Sqlst.Into("Clasificacion_Nombre", New TValue(_Cols.Nombre))
            Sqlst.Into("Clasificacion_Porc_Percepcion", New TValue(_Cols.Porc_Percepcion))
            Sqlst.Into("Clasificacion_Porc_Retencion", New TValue(_Cols.Porc_Retencion))
            Sqlst.Into("Clasificacion_Monto_Percepcion", New TValue(_Cols.Monto_Percepcion))
            Sqlst.Into("Clasificacion_Monto_Retencion", New TValue(_Cols.Monto_Retencion))
            Sqlst.Into("Clasificacion_Es_Percepcion", New TValue(_Cols.Clasificacion_Es_Percepcion))
            ' The update date is always the local clock at the time of the call; any
            ' Fec_Actualizacion in _Cols is ignored.
            Sqlst.Into("Clasificacion_Fec_Actualizacion", New TValue(Now))

            If Sqlst.Execute Then
                Return True
            Else
                ' A failed Execute is logged and kept in _MsgError; the Id already written into
                ' _Cols is not rolled back.
                MENSAJES.Metodos.Save_Msg(Me, Sqlst.MSG_Error, "Insert")
                _MsgError = Sqlst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Modify() As Boolean
        Try

            'creamos la instruccion UPDATE
            Dim Sqlst As New TUpdate(Me._Transaccion.Conexion)
            Sqlst.Table = "Proveedor_Clasificacion"

            ' Emp_Id and Clasificacion_Id are not in the SET list; they only identify the row in
            ' the Where clauses below.
            Sqlst.SetValue("Clasificacion_Nombre", New TValue(_Cols.Nombre))
            Sqlst.SetValue("Clasificacion_Porc_Percepcion", New TValue(_Cols.Porc_Percepcion))
            Sqlst.SetValue("Clasificacion_Porc_Retencion", New TValue(_Cols.Porc_Retencion))
            Sqlst.SetValue("Clasificacion_Monto_Percepcion", New TValue(_Cols.Monto_Percepcion))
            Sqlst.SetValue("Clasificacion_Monto_Retencion", New TValue(_Cols.Monto_Retencion))
            Sqlst.SetValue("Clasificacion_Es_Percepcion", New TValue(_Cols.Clasificacion_Es_Percepcion))
            Sqlst.SetValue("Clasificacion_Fec_Actualizacion", New TValue(Now))

            ' The operator argument is omitted, leaving the builder's default comparison for both
            ' key columns.
            Sqlst.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Sqlst.Where(New TField("Clasificacion_Id"), , New TValue(_Cols.Clasificacion_Id))

            If Sqlst.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sqlst.MSG_Error, "Modify")
                _MsgError = Sqlst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean


        Try
            Dim Sqlst As New TQuery(Me._Transaccion.Conexion)

            ' Only whether any supplier of this company still points at the classification
            ' matters, so "top 1" is written into the field text to fetch at most one row.
            Sqlst.Selected(New TField("top 1 Prov_Clasificacion_Id"))
            Sqlst.From(New TFrom("Proveedor", "A"))
            Sqlst.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Sqlst.Where(New TField("Prov_Clasificacion_Id"), , New TValue(_Cols.Clasificacion_Id))

            If Sqlst.Open Then

                ' Deletion happens only when no supplier uses the classification; otherwise the
                ' fixed message is returned and nothing is deleted.
                If Sqlst.RowCount < 1 Then

                    Dim Delt As New TDelete(Me._Transaccion.Conexion)
                    Delt.Table = "Proveedor_Clasificacion"
                    Delt.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                    Delt.Where(New TField("Clasificacion_Id"), , New TValue(_Cols.Clasificacion_Id))

                    If Delt.Execute Then
                        Return True
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, Delt.MSG_Error, "Remove")
                        _MsgError = Delt.MSG_Error
                        Return False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, "La Clasificación Tributaria no puede ser eliminada ya que tiene proveedores asignados.", "Remove")
                    _MsgError = "La Clasificación Tributaria no puede ser eliminada ya que tiene proveedores asignados."
                    Return False
                End If

            Else
                ' Failure of the check query itself, as opposed to the classification being in
                ' use.
                MENSAJES.Metodos.Save_Msg(Me, Sqlst.MSG_Error, "Remove")
                _MsgError = Sqlst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim Sel As New TQuery(Me._Transaccion.Conexion)

            Sel.Selected(New TField("A", "Emp_Id"))
            Sel.Selected(New TField("A", "Clasificacion_Id"))
            Sel.Selected(New TField("A", "Clasificacion_Nombre"))
            Sel.Selected(New TField("A", "Clasificacion_Porc_Percepcion"))
            Sel.Selected(New TField("A", "Clasificacion_Porc_Retencion"))
            Sel.Selected(New TField("A", "Clasificacion_Monto_Percepcion"))
            Sel.Selected(New TField("A", "Clasificacion_Monto_Retencion"))
            Sel.Selected(New TField("A", "Clasificacion_Es_Percepcion"))
            Sel.Selected(New TField("A", "Clasificacion_Fec_Actualizacion"))

            Sel.From(New TFrom("Proveedor_Clasificacion", "A"))
            Sel.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Sel.Where(New TField("Clasificacion_Id"), , New TValue(_Cols.Clasificacion_Id))

            If Sel.Open Then

                ' Zero matching rows is reported as False with "No hay datos" but is not logged,
                ' and _Cols is reset so stale values are not left behind.
                If Sel.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so the query result must be added after
                    ' Clear and before Record_Load.
                    Me.Clear()
                    _Data.Tables.Add(Sel.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sel.MSG_Error, "ListKey")
                _MsgError = Sel.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True even when nothing matches; callers check _Eof for emptiness. TipoFiltro Nombre
    ''' adds a Parecido match on the name, Codigo an id match, any other value lists every
    ''' classification of Param.Empresa, always ordered by name.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Dim Sel As New TQuery(Me._Transaccion.Conexion)

            Sel.Selected(New TField("A", "Clasificacion_Id", "Id"))
            Sel.Selected(New TField("A", "Clasificacion_Nombre", "Nombre"))

            Sel.From(New TFrom("Proveedor_Clasificacion", "A"))

            Sel.Where(New TField("Emp_Id"), , New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Sel.Where(New TField("A", "Clasificacion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                Sel.Where(New TField("A", "Clasificacion_Id"), , New TValue(Param.Id))
            End If

            Sel.OrdenBy(New TField("A", "Clasificacion_Nombre"), TipoOrden.Ascendente)

            If Sel.Open Then
                _Eof = Not Sel.RowCount > 0
                Me.Clear()
                _Data.Tables.Add(Sel.Data)
                _MsgError = ""
                ' After a list, _Cols is cleared so no earlier single record appears loaded.
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sel.MSG_Error, "List")
                _MsgError = Sel.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the same query as List but returns objects carrying only Clasificacion_Id and Nombre;
    ''' other fields keep whatever the constructor sets.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegProveedorClasificacion)
        Try
            Dim Sel As New TQuery(Me._Transaccion.Conexion)
            Dim resultado As New List(Of TRegProveedorClasificacion)
            Sel.Selected(New TField("A", "Clasificacion_Id", "Id"))
            Sel.Selected(New TField("A", "Clasificacion_Nombre", "Nombre"))

            Sel.From(New TFrom("Proveedor_Clasificacion", "A"))

            Sel.Where(New TField("Emp_Id"), , New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Sel.Where(New TField("A", "Clasificacion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                Sel.Where(New TField("A", "Clasificacion_Id"), , New TValue(Param.Id))
            End If

            Sel.OrdenBy(New TField("A", "Clasificacion_Nombre"), TipoOrden.Ascendente)

            ' An Open failure is turned into an exception so the single Catch handles both cases;
            ' that path returns Nothing rather than an empty list and does not call Save_Msg.
            If Sel.Open Then
                ' Rows are cast to Object, so obj!Id and obj!Nombre are late-bound lookups by the
                ' column aliases set in Selected; renaming those aliases breaks this mapping.
                resultado = (From obj In Sel.Data.Rows.Cast(Of Object)()
                        Select New TRegProveedorClasificacion With {
                            .Clasificacion_Id = obj!Id,
                            .Nombre = obj!Nombre}).ToList
            Else
                Throw New Exception(Sel.MSG_Error)
            End If
            Return resultado
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads only the first row of the first table. The two key columns are read without a null
    ''' check; other nullable columns fall back to "" for the name, 0 for percentages and amounts,
    ''' False for the flag and the current time for the date.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)

            _Cols.Emp_Id = .Item("Emp_Id")

            _Cols.Clasificacion_Id = .Item("Clasificacion_Id")
            ' IIf returns Object, so each value is converted when assigned to the _Cols property;
            ' both branches are evaluated, which is harmless here since reading a DBNull item does
            ' not fail.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Clasificacion_Nombre")), .Item("Clasificacion_Nombre"), "")
            _Cols.Porc_Percepcion = IIf(Not IsDBNull(.Item("Clasificacion_Porc_Percepcion")), .Item("Clasificacion_Porc_Percepcion"), 0)
            _Cols.Porc_Retencion = IIf(Not IsDBNull(.Item("Clasificacion_Porc_Retencion")), .Item("Clasificacion_Porc_Retencion"), 0)
            _Cols.Monto_Percepcion = IIf(Not IsDBNull(.Item("Clasificacion_Monto_Percepcion")), .Item("Clasificacion_Monto_Percepcion"), 0)
            _Cols.Monto_Retencion = IIf(Not IsDBNull(.Item("Clasificacion_Monto_Retencion")), .Item("Clasificacion_Monto_Retencion"), 0)
            _Cols.Clasificacion_Es_Percepcion = IIf(Not IsDBNull(.Item("Clasificacion_Es_Percepcion")), .Item("Clasificacion_Es_Percepcion"), False)
            _Cols.Fec_Actualizacion = IIf(Not IsDBNull(.Item("Clasificacion_Fec_Actualizacion")), .Item("Clasificacion_Fec_Actualizacion"), Now)

        End With

    End Sub

    ''' <summary>
    ''' Derives the next id as the highest Clasificacion_Id for the current company plus one, so
    ''' numbering is per Emp_Id; it throws on query failure, which Insert's Catch turns into a False
    ''' result.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        'obtenemos el maximo
        Dim Sel As New TQuery(Me._Transaccion.Conexion)
        'buscamos el maximo ID existente en la tabla
        Sel.Selected(New TMax(New TField("A", "Clasificacion_Id"), "Maximo"))
        Sel.From(New TFrom("Proveedor_Clasificacion", "A"))
        Sel.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))

        If Sel.Open Then
            ' With no rows for the company, MAX yields NULL and numbering starts at 1.
            If IsDBNull(Sel.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' For example, a highest id of 12 returns 13; the arithmetic runs on the Object
                ' read from the row.
                Return Sel.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Sel.MSG_Error)
        End If

    End Function

End Class
