' Stores, rewrites, deletes and reads supplier file-format definitions, each made of one header
' row in Proveedor_Formato_Archivo_Encabezado and a set of detail rows in
' Proveedor_Formato_Archivo_Detalle, both keyed by Emp_Id and Formato_Archivo_Id. The current
' record lives in _Cols, and every statement runs on the connection of the inherited _Transaccion.
' Insert and Modify write the header and then hand _Cols.Detalle to InsertaDetalle, which replaces
' the detail rows as a whole. ListKey loads one header into _Cols and then pulls its details back
' into _Cols.Detalle, so a format can be read, edited and saved again. Every public method reports
' failure by returning False with _MsgError set.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Imports WELVAVEX.BITACORASQL.Metodos

Public Class TProveedor_Formato_Archivo_Encabezado
Inherits TManagerTable

    ''' <summary>
    ''' The current record, shared by all methods: queries read their keys from it, and Record_Load
    ''' and Carga_Detalle fill it.
    ''' </summary>
    Dim _Cols As New TRegProveedor_Formato_Archivo_Encabezado
    Public Property Col() As TRegProveedor_Formato_Archivo_Encabezado
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegProveedor_Formato_Archivo_Encabezado)
            Me._Cols = value
        End Set
    End Property

    Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim Qry As New TInsert(Me._Transaccion.Conexion)
            Dim Mtz As TFormat_Ticket_Encabezado

            ' The id is taken before the header is built, so the header row and InsertaDetalle
            ' both use the same new id. GetNext_Identity throws if its query fails, and the Catch
            ' below turns that into False.
            _Cols.Formato_Archivo_Id = GetNext_Identity()
            Qry.Table = "Proveedor_Formato_Archivo_Encabezado"
            Qry.Into("Emp_id", New TValue(Me._Cols.Emp_Id))
            Qry.Into("Formato_Archivo_Id", New TValue(Me._Cols.Formato_Archivo_Id))
            Qry.Into("Formato_Archivo_Nombre", New TValue(Me._Cols.Formato_Archivo_Nombre))
            Qry.Into("Formato_Archivo_Formato", New TValue(Me._Cols.Formato_Archivo_Formato))
            Qry.Into("Formato_Archivo_Tiene_Encabezado", New TValue(Me._Cols.Formato_Archivo_Tiene_Encabezado))
            ' The update date comes from the application clock, not from the database.
            Qry.Into("Formato_Archivo_Fec_Actualizacion", New TValue(Now))
            If Qry.Execute Then
                ' The header is written first and the details after it. If the details fail, the
                ' header insert is not undone here, and _MsgError already holds the detail error.
                If InsertaDetalle(_Cols.Detalle, _Cols.Emp_Id, _Cols.Formato_Archivo_Id) Then
                    Return True
                Else
                    Save_Msg(Me, _MsgError, "Insert")
                    Return False
                End If
            Else
                Save_Msg(Me, Qry.MSG_Error, "Insert")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
  
    ''' <summary>
    ''' Replaces the detail rows as a whole rather than merging them: all rows for the given Emp_Id
    ''' and Formato_Archivo_Id are deleted, then each row of pDt.Tables(0) is inserted. Every row
    ''' must have the columns Emp_id, Formato_Archivo_EncaDeta, Formato_Archivo_Codigo,
    ''' Formato_Archivo_Inicio, Formato_Archivo_Largo, Formato_Archivo_Tipo and
    ''' Formato_Archivo_Formato. An empty table leaves the format with no details and still returns
    ''' True.
    ''' </summary>
    Public Function InsertaDetalle(pDt As DataSet, pEmp_id as Integer, pFormato_Archivo_Id as Integer) as Boolean

        Try
            Dim Item As DataRow
            Dim BorraDetalle As TDelete
            Dim InsDetalle As TInsert
            Dim Mtz As New TFormat_Ticket_Encabezado(Me._Transaccion.Conexion)  

            BorraDetalle = New TDelete(Me._Transaccion.Conexion)

            BorraDetalle.Table = "Proveedor_Formato_Archivo_Detalle"
            BorraDetalle.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))          
            BorraDetalle.Where(New TField("Formato_Archivo_Id"), OperadoresFiltros.Igual, New TValue(pFormato_Archivo_Id))

            ' If the delete fails, nothing is inserted.
            If BorraDetalle.Execute Then
                Mtz.Col = New TRegFormat_Ticket_Encabezado

                InsDetalle = New TInsert(Me._Transaccion.Conexion)
                ' It stops at the first failed insert and returns False. Rows inserted before it
                ' are not removed here.
                For Each Item In pDt.Tables(0).Rows
                    ' One TInsert is reused, so Clear must run first to drop the columns from the
                    ' previous row.
                    InsDetalle.Clear()
                    InsDetalle.Table = "Proveedor_Formato_Archivo_Detalle"
                    ' Emp_id comes from each detail row, but Formato_Archivo_Id comes from _Cols,
                    ' not from the parameter. The parameters only scope the delete above.
                    InsDetalle.Into("Emp_id", New TValue(Item("Emp_id")))
                    InsDetalle.Into("Formato_Archivo_Id", New TValue(Me._Cols.Formato_Archivo_Id))
                    InsDetalle.Into("Formato_Archivo_EncaDeta", New TValue(Item("Formato_Archivo_EncaDeta")))
                    InsDetalle.Into("Formato_Archivo_Codigo", New TValue(Item("Formato_Archivo_Codigo")))
                    InsDetalle.Into("Formato_Archivo_Inicio", New TValue(Item("Formato_Archivo_Inicio")))
                    InsDetalle.Into("Formato_Archivo_Largo", New TValue(Item("Formato_Archivo_Largo")))
                    InsDetalle.Into("Formato_Archivo_Tipo", New TValue(Item("Formato_Archivo_Tipo")))
                    InsDetalle.Into("Formato_Archivo_Formato", New TValue(Item("Formato_Archivo_Formato")))         
                    InsDetalle.Into("Formato_Archivo_Fec_Actualizacion", New TValue(Now))
                    If Not (InsDetalle.Execute) Then
                        Save_Msg(Me, InsDetalle.MSG_Error, "InsertaDetalle")
                        _MsgError = InsDetalle.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                Save_Msg(Me, BorraDetalle.MSG_Error, "SalvarArticuloXGasto")
                _MsgError = BorraDetalle.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name, format and has-header flag are changed. The key columns are used in the Where
    ''' clause, and the update date stays as it is.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Qry As New TUpdate(Me._Transaccion.Conexion)

            Qry.Table = "Proveedor_Formato_Archivo_Encabezado"
            Qry.SetValue("Formato_Archivo_Nombre", New TValue(Me._Cols.Formato_Archivo_Nombre))
            Qry.SetValue("Formato_Archivo_Formato", New TValue(Me._Cols.Formato_Archivo_Formato))
            Qry.SetValue("Formato_Archivo_Tiene_Encabezado", New TValue(Me._Cols.Formato_Archivo_Tiene_Encabezado))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Qry.Where(New TField("Formato_Archivo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Formato_Archivo_Id))
            If Qry.Execute Then
                ' The details are rewritten on every Modify, so _Cols.Detalle must hold the full
                ' set. A partial set would delete the missing rows. InsertaDetalle has already
                ' logged and stored the error.
                If Not InsertaDetalle(_Cols.Detalle, _Cols.Emp_Id, _Cols.Formato_Archivo_Id) Then
                    Return False
                End If
                Return True
            Else
                Save_Msg(Me, Qry.MSG_Error, "Modify")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the header row for the current key. This method does not delete the detail
    ''' rows.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Qry As New TDelete(Me._Transaccion.Conexion)

            Qry.Table = "Proveedor_Formato_Archivo_Encabezado"
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Qry.Where(New TField("Formato_Archivo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Formato_Archivo_Id))
            If Qry.Execute Then
                Return True
            Else
                Save_Msg(Me, Qry.MSG_Error, "Remove")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the single format keyed by _Cols.Emp_Id and _Cols.Formato_Archivo_Id. It returns
    ''' True only when the header exists and its details load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_id"))
            Qry.Selected(New TField("A", "Formato_Archivo_Id"))
            Qry.Selected(New TField("A", "Formato_Archivo_Nombre"))
            Qry.Selected(New TField("A", "Formato_Archivo_Formato"))
            Qry.Selected(New TField("A", "Formato_Archivo_Tiene_Encabezado"))

            Qry.From(New TFrom("Proveedor_Formato_Archivo_Encabezado", "A", True))

            Qry.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Qry.Where(New TField("Formato_Archivo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Formato_Archivo_Id))

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    Me._Eof = False
                    ' Clear empties _Data before the new table is added, so Tables(0) is always
                    ' the result just fetched.
                    Me.Clear()
                    Me._Data.Tables.Add(Qry.Data)
                    ' Record_Load must run before Carga_Detalle. Carga_Detalle clears _Data again
                    ' and reads its keys from _Cols. After this call, _Data holds the detail
                    ' table, not the header.
                    Record_Load()

                    If Not Carga_Detalle() Then
                        Return False
                    End If

                    Return True
                Else
                    ' When no header is found, the record is reset and the method returns False,
                    ' so callers can tell "not found" apart from a query error only by _MsgError.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Qry.MSG_Error, "ListKey")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with an Id and Nombre list for lookups: an exact match on the id for
    ''' FiltroCodigo, a Parecido match on the name for FiltroNombre, and no filter for any other
    ''' TipoFiltro. Unlike ListKey, it does not filter by Emp_Id.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)

            Qry.Selected(New TField("A", "Formato_Archivo_Id", "Id"))
            Qry.Selected(New TField("A", "Formato_Archivo_Nombre", "Nombre"))

            Qry.From(New TFrom("Proveedor_Formato_Archivo_Encabezado", "A", True))

            If Param.TipoFiltro = TParam.FiltroCodigo Then
                Qry.Where(New TField("A", "Formato_Archivo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.FiltroNombre Then
                Qry.Where(New TField("A", "Formato_Archivo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Qry.Open Then
                ' An empty result still returns True. Only _Eof shows that nothing was found.
                Me._Eof = (Qry.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Qry.Data)

                Me._MsgError = ""
                ' After a list there is no current record, so _Cols is reset.
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Qry.MSG_Error, "List")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. It needs at least one row, which ListKey
    ''' checks before calling it. The detail set is not loaded here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Formato_Archivo_Id = .Item("Formato_Archivo_Id")
            Me._Cols.Formato_Archivo_Nombre = .Item("Formato_Archivo_Nombre")
            Me._Cols.Formato_Archivo_Formato = .Item("Formato_Archivo_Formato")
            Me._Cols.Formato_Archivo_Tiene_Encabezado = .Item("Formato_Archivo_Tiene_Encabezado")
        End With
    End Sub

    ''' <summary>
    ''' The next id is counted per company. For example, if the largest Formato_Archivo_Id for
    ''' Emp_Id 3 is 7, this returns 8. If that company has no formats yet, MAX returns NULL and the
    ''' result is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim odtTemp As New TQuery(Me._Transaccion.Conexion)

        odtTemp.Selected(New TMax(New TField("A", "Formato_Archivo_Id"), "Maximo"))
        odtTemp.From(New TFrom("Proveedor_Formato_Archivo_Encabezado", "A", True))
        odtTemp.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
        If odtTemp.Open Then
            If IsDBNull(odtTemp.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' The two steps, reading the largest id and then inserting, are separate
                ' statements. Two inserts that overlap can read the same maximum.
                Return (odtTemp.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            Throw New Exception(odtTemp.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Loads the detail rows of the current key into _Data and makes _Cols.Detalle point at that
    ''' same DataSet. InsertaDetalle can then read it back by column name on the next Modify.
    ''' </summary>
    Private Function Carga_Detalle() As Boolean
        Try
            Dim Qry As New TQuery(Me._Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_Id"))
            ' This field is built from "0" with alias Id and is extra to the detail columns.
            ' InsertaDetalle ignores it because it reads only the columns it names.
            Qry.Selected(New TField("", "0", "Id"))
            Qry.Selected(New TField("A", "Formato_Archivo_Id"))
            Qry.Selected(New TField("A", "Formato_Archivo_EncaDeta"))
            Qry.Selected(New TField("A", "Formato_Archivo_Codigo"))
            Qry.Selected(New TField("A", "Formato_Archivo_Inicio"))
            Qry.Selected(New TField("A", "Formato_Archivo_Largo"))
            Qry.Selected(New TField("A", "Formato_Archivo_Tipo"))
            Qry.Selected(New TField("A", "Formato_Archivo_Formato"))
            Qry.From(New TFrom("Proveedor_Formato_Archivo_Detalle", "A", True))
            Qry.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Qry.Where(New TField("Formato_Archivo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Formato_Archivo_Id))
            If Qry.Open Then
                ' _Eof is set to False even when the format has no detail rows, since an empty
                ' detail set is valid.
                Me._Eof = False
                Me.Clear()
                Me._Data.Tables.Add(Qry.Data)
                Me._Cols.Detalle = Me._Data
                Return True
            Else
                Save_Msg(Me, Qry.MSG_Error, "Carga_Detalle")
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
