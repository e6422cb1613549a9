' Loads print-format definitions from the database for a document: `ListarDatos` reads header rows
' from `inv_hablador_format_encabezado`, and `ListarDetalle` reads field-layout rows from
' `inv_hablador_format_detalle`. The constructor builds two empty schemas, `Encabezado` and
' `Detalle`, exposed as replaceable properties, but neither query fills them. `ListarDatos` keeps
' its result in the inherited `_Data` set, while `ListarDetalle` hands its table straight back.
' Both queries set `_Eof` and `_MsgError` and return Nothing when no row matches or the query
' fails, so callers must check for Nothing before use.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class THablador
    Inherits TManagerTable

#Region " Atributos "

    ''' <summary>
    ''' Header schema built in the constructor; `ListarDatos` does not write rows here, its result
    ''' goes into `_Data` instead.
    ''' </summary>
    Private _Encabezado As DataTable
    ''' <summary>
    ''' Detail schema holding only `Art_Id`; the layout rows from `ListarDetalle` come back as a
    ''' separate table with different columns.
    ''' </summary>
    Private _Detalle As DataTable

#End Region

#Region " Constructor de la clase "

    ''' <summary>
    ''' Schemas are built right after the base constructor, so both properties are non-null as soon
    ''' as the object exists.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, Optional ByVal pIniciarTransaccion As Boolean = True)
        MyBase.New(pConexion)
        GenereEstructura()
    End Sub

#End Region

#Region " Propiedades "

    ''' <summary>
    ''' The setter takes any table or Nothing without checking it against the schema built in
    ''' `GenereEstructura`.
    ''' </summary>
    Public Property Encabezado() As DataTable
        Get
            Return _Encabezado
        End Get
        Set(value As DataTable)
            _Encabezado = value
        End Set
    End Property
    Public Property Detalle() As DataTable
        Get
            Return _Detalle
        End Get
        Set(value As DataTable)
            _Detalle = value
        End Set
    End Property

#End Region

#Region " Metodos "

    ''' <summary>
    ''' Selects the header layout of active formats, replaces the contents of `_Data` with a copy
    ''' named `Encabezado`, and returns that copy; with no match it sets `_Eof` and returns Nothing.
    ''' </summary>
    Public Function ListarDatos(pDocumento As String) As DataTable
        Dim mQ As TQuery
        Try
            mQ = New TQuery(_Transaccion.Conexion)
            mQ.Selected(New TField("A", "Consecutivo"))
            mQ.Selected(New TField("A", "Documento"))
            mQ.Selected(New TField("A", "Documento_Nombre"))
            mQ.Selected(New TField("A", "Documento_Tipo"))
            mQ.Selected(New TField("A", "Width"))
            mQ.Selected(New TField("A", "Height"))
            mQ.Selected(New TField("A", "Incremento"))
            mQ.Selected(New TField("A", "Documento_Alto_Encabezado"))
            mQ.Selected(New TField("A", "Documento_Alto_Pie"))
            mQ.From(New TFrom("inv_hablador_format_encabezado", "A", True))
            ' Both an empty string and Nothing compare equal to "" in VB, so either lists every
            ' active format instead of one document.
            If pDocumento <> "" Then
                mQ.Where(New TField("A", "Documento"), OperadoresFiltros.Igual, New TValue(pDocumento))
            End If
            ' Inactive formats are always excluded, even when a specific document is requested.
            mQ.Where(New TField("A", "Documento_Activo"), OperadoresFiltros.Igual, New TValue(1))
            If mQ.Open Then
                If mQ.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Copying gives a table that can be added to `_Data`, since a DataTable may
                    ' belong to only one DataSet at a time.
                    Dim table = mQ.Data.Copy()
                    table.TableName = "Encabezado"
                    _Data.Tables.Add(table)
                    ' Index 0 is the table just added only when `_Data` holds no other table after
                    ' `Clear`.
                    Return _Data.Tables(0)
                Else
                    _Eof = True
                    _MsgError = "No hay detalle"
                    Return Nothing
                End If
            Else
                Save_Msg(Me, mQ.MSG_Error, "ListarDetalle")
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the printable field rows of one document, with position, font, alignment and content
    ''' columns, as the query's own table rather than storing it in `_Data`.
    ''' </summary>
    Public Function ListarDetalle(pDocumento As String) As DataTable
        Dim mQ As TQuery
        Try
            mQ = New TQuery(_Transaccion.Conexion)
            mQ.Selected(New TField("A", "Datos"))
            mQ.Selected(New TField("A", "X"))
            mQ.Selected(New TField("A", "Y"))
            mQ.Selected(New TField("A", "Font"))
            mQ.Selected(New TField("A", "Size"))
            mQ.Selected(New TField("A", "Align"))
            mQ.Selected(New TField("A", "Incremento"))
            mQ.Selected(New TField("A", "Ignorar"))
            mQ.Selected(New TField("A", "Formato"))
            mQ.Selected(New TField("A", "Detalle"))
            mQ.Selected(New TField("A", "Imprimir_Contenido"))
            mQ.Selected(New TField("A", "Contenido"))
            mQ.Selected(New TField("A", "Campo_BD"))
            mQ.Selected(New TField("A", "Formato"))
            mQ.Selected(New TField("A", "Longitud"))
            mQ.From(New TFrom("inv_hablador_format_detalle", "A", True))
            ' Unlike `ListarDatos`, the document filter is always added, so an empty `pDocumento`
            ' matches only rows whose `Documento` equals that value.
            mQ.Where(New TField("A", "Documento"), OperadoresFiltros.Igual, New TValue(pDocumento))
            ' Rows flagged to be ignored never come back, so the `Ignorar` column in the result is
            ' always 0.
            mQ.Where(New TField("A", "Ignorar"), OperadoresFiltros.Igual, New TValue(0))
            If mQ.Open Then
                If mQ.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Return mQ.Data
                Else
                    _Eof = True
                    _MsgError = "No hay detalle"
                    Return Nothing
                End If
            Else
                Save_Msg(Me, mQ.MSG_Error, "ListarDetalle")
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region

#Region " Metodos Privados "

    ''' <summary>
    ''' Defines column names and types only; no rows are added, and the eight header columns match
    ''' the `ListarDatos` selection without `Consecutivo`.
    ''' </summary>
    Private Sub GenereEstructura()
        _Encabezado = New DataTable("Encabezado")
        _Encabezado.Columns.Add(New DataColumn("Documento", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Documento_Nombre", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Documento_Tipo", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Width", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Height", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Incremento", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Documento_Alto_Encabezado", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Documento_Alto_Pie", Type.GetType("System.Int32")))

        _Detalle = New DataTable("Detalle")
        _Detalle.Columns.Add(New DataColumn("Art_Id", Type.GetType("System.Int32")))

    End Sub

    Protected Overrides Function GetNext_Identity() As Long

    End Function

#End Region

#Region " Metodos Generador "

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Public Overrides Function Remove() As Boolean

    End Function


#End Region

End Class
