' Reads and writes rows of the Tipo_Identificacion table, keyed for lookups and updates on
' Tipo_Formato_id. The Col record is the shared working state. Callers set Col.Tipo_Formato_id
' before ListKey, Existe or Modify, and fill all of Col before Insert. ListKey loads the first
' matching row back into Col through Record_Load. List adds its result table to Data, and Lista
' returns typed records without touching Data or Col. Failures are logged through Metodos.Save_Msg
' and kept in MSG_Error, and the method then returns False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class Tipo_Identificacion_FE
    Private _Cols As TRegTipo_Identificacion
    Protected _Data As DataSet
    Protected _Conexion As Acceso_Generico
    Protected _MsgError As String
    Protected _Emp_id, _Suc_id, _Caja_id, _Bodega_id As Int32
    Private _TransaccionLDCOM As TTransaction
    Private _NumFactura As Long = 0

    Public Sub New(pConexion As Acceso_Generico, pConexionLDCOM As Acceso_Generico)
        Me._Data = New DataSet
        Me._Conexion = pConexion
        Me._TransaccionLDCOM = New TTransaction(pConexionLDCOM)
        Me._Cols = New TRegTipo_Identificacion
        Me._MsgError = ""
    End Sub

    Public Property Data As DataSet
        Get
            Return Me._Data
        End Get
        Set(value As DataSet)
            Me._Data = value
        End Set
    End Property
    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property
    Public Property Col As TRegTipo_Identificacion
        Get
            Return Me._Cols
        End Get
        Set(value As TRegTipo_Identificacion)
            Me._Cols = value
        End Set
    End Property
    ''' <summary>
    ''' The filter uses Col.Tipo_Formato_id, so that field must be set first. When rows match, Col
    ''' is filled from the first row only, even if several rows share the id. When nothing matches,
    ''' Col is reset and MSG_Error holds "No hay datos". Both cases return through the same Boolean,
    ''' so only a True result means Col holds a loaded record.
    ''' </summary>
    Public Function ListKey() As Boolean
        Try
            Dim zQry = New TQuery(Me._Conexion)
            zQry.Selected(New TField("A", "TipoIdentificacion", "TipoIdentificacion"))
            zQry.Selected(New TField("A", "Descripcion", "Descripcion"))
            zQry.Selected(New TField("A", "Tipo_Formato_id", "Tipo_Formato_id"))
            zQry.Selected(New TField("A", "Tipo_Formato_Dato", "Tipo_Formato_Dato"))
            zQry.Selected(New TField("A", "Tipo_Formato_Extranjero", "Tipo_Formato_Extranjero"))
            ' Fec_Actualizacion is selected because Record_Load copies it into Col.
            zQry.Selected(New TField("A", "Fec_Actualizacion"))

            zQry.From(New TFrom("Tipo_Identificacion", "A", True))

            zQry.Where(New TField("Tipo_Formato_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Formato_id))

            If zQry.Open Then
                If zQry.RowCount > 0 Then
                    ' Data is emptied before the result is added, because Record_Load always
                    ' reads Tables(0).
                    Me._Data.Tables.Clear()
                    Me._Data.Tables.Add(zQry.Data)
                    Call Record_Load()
                    Return True
                Else
                    _MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(zQry.MSG_Error)
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This only checks whether any row carries Col.Tipo_Formato_id, and it changes neither Col nor
    ''' MSG_Error. A failed Open, an exception and a missing row all give False, so a False result
    ''' alone does not show which of these happened.
    ''' </summary>
    Public Function Existe() As Boolean
        Try
            Dim zQry = New TQuery(Me._Conexion)
            zQry.Selected(New TField("A", "TipoIdentificacion", "TipoIdentificacion"))
            zQry.From(New TFrom("Tipo_Identificacion", "A", True))

            zQry.Where(New TField("Tipo_Formato_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Formato_id))

            If zQry.Open Then
                If zQry.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Param.TipoFiltro selects the filter. String does a Parecido match of Descripcion against
    ''' Param.Nombre, Numerico matches Tipo_Formato_id to Param.Id, and any other value returns
    ''' every row.
    ''' </summary>
    Public Function [List](ByVal Param As ParamFilter) As Boolean
        Try
            Dim zQry = New TQuery(Me._Conexion)
            zQry.Selected(New TField("A", "TipoIdentificacion"))
            zQry.Selected(New TField("A", "Descripcion"))
            zQry.Selected(New TField("A", "Fec_Actualizacion"))
            ' Tipo_Formato_id is aliased as Id here, unlike in ListKey, so code that reads Data
            ' after List must look for the Id column.
            zQry.Selected(New TField("A", "Tipo_Formato_id", "Id"))
            zQry.Selected(New TField("A", "Tipo_Formato_Dato"))
            zQry.Selected(New TField("A", "Tipo_Formato_Extranjero"))
            zQry.From(New TFrom("Tipo_Identificacion", "A", True))
            If Param.TipoFiltro = TParam.String Then
                zQry.Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Numerico Then
                zQry.Where(New TField("A", "Tipo_Formato_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            zQry.OrdenBy(New TField("A", "TipoIdentificacion"), TipoOrden.Ascendente)
            If zQry.Open Then
                ' Tables already in Data are kept and the new table is added after them, so its
                ' index depends on earlier calls. For example, after a successful ListKey this
                ' result becomes Tables(1).
                Me._Data.Tables.Add(zQry.Data)
                _MsgError = ""
                ' Col is reset on success, so after List no current record is loaded, even if
                ' ListKey loaded one before.
                Me._Cols.Initialize()
                Return True
            Else
                Throw New Exception(zQry.MSG_Error)
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every stored value except the date comes from Col, so all of its fields must be set first.
    ''' Fec_Actualizacion is filled through TGetDate and not from Col.Tipo_Fecha_Actualizacion.
    ''' </summary>
    Public Function Insert() As Boolean
        Try
            Dim zQry = New TInsert(Me._Conexion)
            zQry.Table = "Tipo_Identificacion"
            zQry.Into("TipoIdentificacion", New TValue(Me._Cols.Tipo_Identificacion))
            zQry.Into("Descripcion", New TValue(Me._Cols.Tipo_Descripcion))
            zQry.Into("Tipo_Formato_id", New TValue(Me._Cols.Tipo_Formato_id))
            zQry.Into("Tipo_Formato_Dato", New TValue(Me._Cols.Tipo_Formato_Dato))
            zQry.Into("Tipo_Formato_Extranjero", New TValue(Me._Cols.Tipo_Formato_Extranjero))
            zQry.Into("Fec_Actualizacion", New TGetDate)
            If zQry.Execute Then
                Return True
            Else
                Throw New Exception(zQry.MSG_Error)
            End If

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rows are matched on Col.Tipo_Formato_id, and neither that column nor TipoIdentificacion is
    ''' written. Every row sharing the id receives the new Descripcion, the format values and a
    ''' fresh Fec_Actualizacion.
    ''' </summary>
    Public Function Modify() As Boolean
        Try
            Dim zUpd = New TUpdate(Me._Conexion)
            zUpd.Table = "Tipo_Identificacion"
            zUpd.SetValue("Descripcion", New TValue(Me._Cols.Tipo_Descripcion))
            zUpd.SetValue("Tipo_Formato_Dato", New TValue(Me._Cols.Tipo_Formato_Dato))
            zUpd.SetValue("Tipo_Formato_Extranjero", New TValue(Me._Cols.Tipo_Formato_Extranjero))
            zUpd.SetValue("Fec_Actualizacion", New TGetDate)
            zUpd.Where(New TField("Tipo_Formato_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo_Formato_id))
            If zUpd.Execute Then
                Return True
            Else
                Throw New Exception(zUpd.MSG_Error)
            End If

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This builds the same filtered and ordered query as List, but it maps the rows into new
    ''' TRegTipo_Identificacion objects instead of storing a table. Nothing stands for a failure,
    ''' and an empty list means no row matched.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegTipo_Identificacion)
        Try
            Dim zQry = New TQuery(Me._Conexion)
            zQry.Selected(New TField("A", "TipoIdentificacion"))
            zQry.Selected(New TField("A", "Descripcion"))
            zQry.Selected(New TField("A", "Fec_Actualizacion"))
            zQry.Selected(New TField("A", "Tipo_Formato_id", "Id"))
            zQry.Selected(New TField("A", "Tipo_Formato_Dato"))
            zQry.Selected(New TField("A", "Tipo_Formato_Extranjero"))
            zQry.From(New TFrom("Tipo_Identificacion", "A", True))
            If Param.TipoFiltro = TParam.String Then
                zQry.Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Numerico Then
                zQry.Where(New TField("A", "Tipo_Formato_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            zQry.OrdenBy(New TField("A", "TipoIdentificacion"), TipoOrden.Ascendente)
            If zQry.Open Then
                Return (From DataRow In zQry.Data.Rows
                       Select New TRegTipo_Identificacion With {.Tipo_Identificacion = DataRow("TipoIdentificacion"),
                           .Tipo_Descripcion = DataRow("Descripcion"),
                           .Tipo_Formato_id = DataRow("Id"),
                           .Tipo_Formato_Dato = DataRow("Tipo_Formato_Dato"),
                           .Tipo_Formato_Extranjero = DataRow("Tipo_Formato_Extranjero")}).ToList()
            Else
                Throw New Exception(zQry.MSG_Error)
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Lista")
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of Tables(0) into Col after first resetting it. This relies on ListKey having
    ''' just cleared Data and added a result with at least one row; without that, Rows(0) would not
    ''' exist or would come from an older table.
    ''' </summary>
    Protected Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Tipo_Identificacion = .Item("TipoIdentificacion")
            Me._Cols.Tipo_Descripcion = .Item("Descripcion")
            Me._Cols.Tipo_Fecha_Actualizacion = .Item("Fec_Actualizacion")
            Me._Cols.Tipo_Formato_id = .Item("Tipo_Formato_id")
            Me._Cols.Tipo_Formato_Dato = .Item("Tipo_Formato_Dato")
            Me._Cols.Tipo_Formato_Extranjero = .Item("Tipo_Formato_Extranjero")
        End With
    End Sub

End Class
