' Reads label print formats: ListarDatos returns the header rows of active formats and
' ListarDetalle returns the field layout rows of one format. Both build a query through TQuery,
' report outcomes through the inherited _Eof and _MsgError fields, and return Nothing whenever no
' table is produced. Callers tell an empty result apart from a failure by checking _Eof after
' Nothing comes back.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos

Public Class TEtiqueta
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub
    Public Overrides Function Insert() As Boolean

    End Function
    Public Overrides Function Modify() As Boolean

    End Function
    Public Overrides Function Remove() As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

    End Function
    ''' <summary>
    ''' Returns the table of active format headers, named "Encabezado"; on no rows it sets _Eof to
    ''' True and _MsgError to "No hay datos".
    ''' </summary>
    Public Function ListarDatos(ByVal pDocumento As String) As DataTable
        Try
            Dim pSql As New TQuery(_Transaccion.Conexion)

            pSql.Selected(New TField("A", "Consecutivo"))
            pSql.Selected(New TField("A", "Documento"))
            pSql.Selected(New TField("A", "Documento_Nombre"))
            pSql.Selected(New TField("A", "Documento_Tipo"))
            pSql.Selected(New TField("A", "Width"))
            pSql.Selected(New TField("A", "Height"))
            pSql.Selected(New TField("A", "Incremento"))
            pSql.Selected(New TField("A", "Documento_Alto_Encabezado"))
            pSql.Selected(New TField("A", "Documento_Alto_Pie"))
            pSql.Selected(New TField("A", "Cantidad"))
            pSql.Selected(New TField("A", "Incremento_Y"))


            pSql.From(New TFrom("Inv_Etiqueta_Format_Encabezado", "A", True))

            ' An empty document name adds no document filter, so every active format header is
            ' returned.
            If pDocumento <> "" Then pSql.Where(New TField("A", "Documento"), OperadoresFiltros.Igual, New TValue(pDocumento))
            ' Only headers with Documento_Activo equal to 1 are listed, whatever document is asked
            ' for.
            pSql.Where(New TField("A", "Documento_Activo"), OperadoresFiltros.Igual, New TValue(1))

            If pSql.Open() = True Then
                If pSql.RowCount > 0 Then
                    _Eof = False
                    ' Renaming the table lets callers find it by name, for example after adding it
                    ' to a DataSet together with the detail table.
                    pSql.Data.TableName = "Encabezado"
                    Return pSql.Data
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                End If
            Else
                ' When the open fails, _Eof is cleared and _MsgError takes the query's error.
                _Eof = False
                _MsgError = pSql.MSG_Error
                Save_Msg(Me, pSql.MSG_Error, "ListarDatos")
            End If
            ' Reached on an empty result and on a failed open alike; only _Eof differs between
            ' them.
            Return Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListarDatos")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the layout rows for one document; on no rows it sets _Eof to True and _MsgError to
    ''' "No hay detalle".
    ''' </summary>
    Public Function ListarDetalle(ByVal pDocumento As String) As DataTable
        Try

            Dim pSql As New TQuery(_Transaccion.Conexion)

            pSql.Selected(New TField("A", "Datos"))
            pSql.Selected(New TField("A", "X"))
            pSql.Selected(New TField("A", "Y"))
            pSql.Selected(New TField("A", "Font"))
            pSql.Selected(New TField("A", "Size"))
            pSql.Selected(New TField("A", "Align"))
            pSql.Selected(New TField("A", "Incremento"))
            pSql.Selected(New TField("A", "Ignorar"))
            pSql.Selected(New TField("A", "Formato"))
            pSql.Selected(New TField("A", "Detalle"))
            pSql.Selected(New TField("A", "Imprimir_Contenido"))
            pSql.Selected(New TField("A", "Contenido"))
            pSql.Selected(New TField("A", "Campo_BD"))
            pSql.Selected(New TField("A", "Formato"))
            pSql.Selected(New TField("A", "Longitud"))


            pSql.From(New TFrom("Inv_Etiqueta_Format_Detalle", "A", True))
            ' Unlike ListarDatos, the document filter is always applied, so an empty name only
            ' matches rows whose Documento equals that value.
            pSql.Where(New TField("A", "Documento"), OperadoresFiltros.Igual, New TValue(pDocumento))
            ' Rows marked with a nonzero Ignorar are excluded, so the returned rows all carry
            ' Ignorar equal to 0.
            pSql.Where(New TField("A", "Ignorar"), OperadoresFiltros.Igual, New TValue(0))

            If pSql.Open() = True Then
                If pSql.RowCount > 0 Then
                    _Eof = False
                    ' Clear is called only on this success path, after the data is ready and
                    ' before it is returned; the empty and failed paths skip it.
                    Clear()
                    Return pSql.Data
                Else
                    _Eof = True
                    _MsgError = "No hay detalle"
                End If
            Else
                ' As in ListarDatos, an open failure clears _Eof and _MsgError takes the query's error.
                _Eof = False
                _MsgError = pSql.MSG_Error
                Save_Msg(Me, pSql.MSG_Error, "ListarDetalle")
            End If
            Return Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListarDetalle")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    Protected Overrides Sub Record_Load()

    End Sub
    Protected Overrides Function GetNext_Identity() As Long

    End Function

End Class
