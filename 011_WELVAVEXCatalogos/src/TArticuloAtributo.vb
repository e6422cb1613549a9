' Maps rows of the Articulo_Atributo table, each linking an article to an attribute within a
' company, to and from the single record held in _Cols. Insert, Modify and Remove read their
' values from that record and run on the connection of the inherited _Transaccion, while ListKey
' loads one row back into it through Record_Load. List and Lista_DetalleArticulo fill the
' inherited _Data set and _Eof flag for the base class to consume, whereas the Lista functions
' return typed record lists built from joins with Atributo and Articulo_Atributo_Detalle. When a
' statement fails or throws, the query methods log the message through Save_Msg, copy it to
' _MsgError and return False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TArticuloAtributo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Working record shared by every method: the write methods and the filters of ListKey and
    ''' GetIdPorAtributo read it, ListKey, Record_Load and GetIdPorAtributo write into it, and List
    ''' and Lista_DetalleArticulo reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegArticuloAtributo

#Region "CONSTRUCTOR"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        ' The connection goes to the base class; every statement in this class is built on
        ' _Transaccion.Conexion, which is inherited rather than declared here.
        MyBase.New(pConexion)
    End Sub
#End Region

#Region "PROPIEDADES"
    ''' <summary>
    ''' The record is handed out and taken in by reference, so a caller that assigns a new record
    ''' changes what the next Insert, Modify or Remove writes.
    ''' </summary>
    Public Property Col() As TRegArticuloAtributo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegArticuloAtributo)
            _Cols = value
        End Set
    End Property
#End Region

#Region "METODOS REMOVE INSERT UPDATE"
    ''' <summary>
    ''' Writes every column except the key and stamps Fec_Actualizacion with the local Now, ignoring
    ''' any date on the record. After a successful insert the generated key is read back into
    ''' _Cols.Id, so a later Modify or Remove on the same instance targets the new row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "Articulo_Atributo"

            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Sql.Into("Atributo_Id", New TValue(_Cols.Atributo_Id))
            Sql.Into("Variacion", New TValue(_Cols.Variacion))
            Sql.Into("Representar_Imagen", New TValue(_Cols.Representa_Imagen))
            Sql.Into("Fec_Actualizacion", New TValue(Now))

            If Sql.Execute Then

                'Recupera el Identity de a tabla
                Dim Q As TQuery = New TQuery(_Transaccion.Conexion)
                ' @@IDENTITY returns the last identity value issued in this session. It is read
                ' by a second query on the same connection after the insert has run.
                Q.Selected(New TField("@@IDENTITY"))
                ' If this second query fails, Insert still returns True and _Cols.Id keeps
                ' whatever value it held before.
                If Q.Open Then
                    ' SELECT @@IDENTITY yields a single row with a single column, so cell (0, 0)
                    ' is the new key.
                    _Cols.Id = Q.Data.Rows(0).Item(0)
                End If

                Return True
            Else
                ' The method name is passed as the log source, and _MsgError keeps the same text
                ' for the caller to show.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Only Variacion, Representar_Imagen and the timestamp change; Emp_Id, Articulo_Id and
    ''' Atributo_Id cannot be edited here. The row is chosen by _Cols.Id alone.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Articulo_Atributo"

            Sql.SetValue("Variacion", New TValue(_Cols.Variacion))
            Sql.SetValue("Representar_Imagen", New TValue(_Cols.Representa_Imagen))
            Sql.SetValue("Fec_Actualizacion", New TValue(Now))
            Sql.Where(New TField("Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Both conditions must hold, so the record must carry the article as well as the key. For
    ''' example, Id 15 paired with the Articulo_Id of a different article matches no row.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Sql As New TDelete(_Transaccion.Conexion)

            Sql.Table = "Articulo_Atributo"
            Sql.Where(New TField("Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reloads one link by _Cols.Id into _Data and then into _Cols. Returns False both when nothing
    ''' matches and when the query fails; only the first case sets _Eof and the fixed message.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id"))
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Articulo_Id"))
            Sql.Selected(New TField("A", "Atributo_Id"))
            Sql.Selected(New TField("A", "Variacion"))
            Sql.Selected(New TField("A", "Representar_Imagen"))
            Sql.From(New TFrom("Articulo_Atributo", "A", True))

            ' The field is unqualified while the table is aliased A; this works because
            ' Articulo_Atributo is the only table in the FROM list.
            Sql.Where(New TField("Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Sql.Open Then
                ' No match is reported as False with "No hay datos" and a reset record, which
                ' tells it apart from a driver error, where the message comes from Sql.MSG_Error.
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    ' Record_Load reads row 0 of _Data.Tables(0), so at this point the query
                    ' result must be the first table in _Data.
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Selects only the key, aliased Id. The company filter always applies; the key filter only
    ''' when TipoFiltro is TParam.Id, and otherwise every link of the company is listed. An empty
    ''' result still returns True, with _Eof set to True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id", "Id"))

            Sql.From(New TFrom("Articulo_Atributo", "A", True))

            'si esta presente este filtro 
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            If Sql.Open Then
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                ' The record is reset because List loads no row into it; callers read the rows
                ' from _Data instead.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "LISTADOS PERSONALIZADOS"


    ''' <summary>
    ''' Runs the same query as List but returns records with only Id filled. It returns an empty
    ''' list when nothing matches and Nothing when the query fails or throws, so callers must check
    ''' for Nothing before using the result.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegArticuloAtributo)
        Try
            Dim Resultado As New List(Of TRegArticuloAtributo)

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id", "Id"))

            Sql.From(New TFrom("Articulo_Atributo", "A", True))

            'si esta presente este filtro 
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then

                    ' Rows is a non-generic collection, so A is typed as Object and A("Id") is
                    ' resolved by late binding at run time.
                    Resultado = (From A In Sql.Data.Rows
                            Select New TRegArticuloAtributo With
                            {
                                 .Id = A("Id")
                                }).ToList()

                End If

                Return Resultado

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Lista")
                Me._MsgError = Sql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns one product's links with the attribute's type and name. The product filter applies
    ''' only when TipoFiltro is TParam.Id.
    ''' </summary>
    Public Function Lista_Articulo(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegArticuloAtributo)
        ' On success the result may be empty, since the list starts empty and is replaced only
        ' when rows come back; on failure the result is Nothing.
        Try
            Dim Lista As New List(Of TRegArticuloAtributo)

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id", "Id"))
            Sql.Selected(New TField("A", "Atributo_Id", "AtributoId"))
            Sql.Selected(New TField("A", "Variacion", "Variacion"))
            Sql.Selected(New TField("A", "Representar_Imagen", "Imagen"))
            'Nombre del atributo!
            Sql.Selected(New TField("B", "Tipo", "Tipo"))
            Sql.Selected(New TField("B", "Nombre", "NombreAtributo"))

            Sql.From(New TFrom("Articulo_Atributo", "A", True))
            ' Both tables are listed in FROM and joined through the Where on Atributo_Id below,
            ' which compares two fields instead of a field and a value.
            Sql.From(New TFrom("Atributo", "B", True))

            'si esta presente este filtro 
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            End If
            Sql.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TField("B", "Atributo_Id"))

            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then

                    Lista = (From A In Sql.Data.Rows
                            Select New TRegArticuloAtributo With
                            {
                                 .Id = A("Id"),
                                 .Atributo_Id = A("AtributoId"),
                                 .Variacion = A("Variacion"),
                                 .Representa_Imagen = A("Imagen"),
                                 .Tipo_Atributo = A("Tipo"),
                                 .Atributo_Nombre = A("NombreAtributo")
                                }).ToList()

                End If

                Return Lista

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Lista")
                Me._MsgError = Sql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Three-way join keeping only attributes of Tipo "TE" that have detail rows. A link with no
    ''' detail row is left out, and a link with several detail rows appears once per row, each
    ''' carrying its own Valor in ValorDetalle.
    ''' </summary>
    Public Function Lista_DetalleTipoText(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegArticuloAtributo)
        Try
            Dim Lista As New List(Of TRegArticuloAtributo)

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id", "Id"))
            Sql.Selected(New TField("A", "Atributo_Id", "AtributoId"))
            Sql.Selected(New TField("C", "Valor", "Valor"))
            Sql.Selected(New TField("A", "Variacion", "Variacion"))
            Sql.Selected(New TField("A", "Representar_Imagen", "Imagen"))
            'Nombre del atributo!
            Sql.Selected(New TField("B", "Nombre", "NombreAtributo"))

            Sql.From(New TFrom("Articulo_Atributo", "A", True))
            Sql.From(New TFrom("Atributo", "B", True))
            Sql.From(New TFrom("Articulo_Atributo_Detalle", "C", True))


            'si esta presente este filtro 
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' As in Lista_Articulo, the article filter applies only when TipoFiltro is TParam.Id;
            ' otherwise every matching link of the company is returned.
            If Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            End If
            Sql.Where(New TField("B", "Tipo"), OperadoresFiltros.Igual, New TValue("TE"))

            Sql.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TField("B", "Atributo_Id"))
            ' Ties each detail row to its link by the shared Articulo_Atributo_Id, which is what
            ' makes the result one row per detail.
            Sql.Where(New TField("A", "Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Atributo_Id"))

            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then

                    Lista = (From A In Sql.Data.Rows
                            Select New TRegArticuloAtributo With
                            {
                                 .Id = A("Id"),
                                 .Atributo_Id = A("AtributoId"),
                                 .ValorDetalle = A("Valor"),
                                 .Variacion = A("Variacion"),
                                 .Representa_Imagen = A("Imagen"),
                                 .Atributo_Nombre = A("NombreAtributo")
                                }).ToList()

                End If

                Return Lista

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Lista")
                Me._MsgError = Sql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fills _Data like List does, but the article filter here applies whatever TipoFiltro is, so
    ''' Param.Articulo must be set. The columns keep their table names, because none are given an
    ''' alias.
    ''' </summary>
    Public Function Lista_DetalleArticulo(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id"))
            Sql.Selected(New TField("B", "Tipo"))
            Sql.Selected(New TField("A", "Atributo_Id"))
            Sql.Selected(New TField("B", "Nombre"))

            Sql.From(New TFrom("Articulo_Atributo", "A", True))
            Sql.From(New TFrom("Atributo", "B", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Sql.Where(New TField("B", "Atributo_Id"), OperadoresFiltros.Igual, New TField("A", "Atributo_Id"))

            If Sql.Open Then
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                ' The rows are not copied into the record; it is only reset, so Col does not show
                ' a row from an earlier load.
                _Cols.Initialize()
                Return True
            Else
                ' Errors here are logged under the source name "Lista_Articulo".
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Lista_Articulo")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Takes the article from the Articulo argument rather than from Param, and returns only
    ''' attributes of Tipo "SE". If Articulo is Nothing, reading Articulo_Id throws
    ''' NullReferenceException, which is caught, so the method returns Nothing.
    ''' </summary>
    Public Function Lista_Atributos_Articulo(ByVal Articulo As TRegArticulo, ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegArticuloAtributo)
        Try
            Dim Lista As New List(Of TRegArticuloAtributo)

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id", "Id"))
            Sql.Selected(New TField("A", "Atributo_Id", "AtributoId"))
            Sql.Selected(New TField("B", "Nombre", "NombreAtributo"))
            Sql.Selected(New TField("B", "Tipo", "Tipo"))

            Sql.From(New TFrom("Articulo_Atributo", "A", True))
            Sql.From(New TFrom("Atributo", "B", True))

            'si esta presente este filtro 
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Articulo.Articulo_Id))
            ' Fixed type code; links to attributes of any other Tipo are excluded from this list.
            Sql.Where(New TField("B", "Tipo"), OperadoresFiltros.Igual, New TValue("SE"))
            Sql.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TField("B", "Atributo_Id"))

            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then

                    Lista = (From A In Sql.Data.Rows
                            Select New TRegArticuloAtributo With
                            {
                                 .Id = A("Id"),
                                 .Atributo_Nombre = A("NombreAtributo"),
                                 .Atributo_Id = A("AtributoId"),
                                 .Tipo_Atributo = A("Tipo")
                                }).ToList()

                End If

                Return Lista

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Lista")
                Me._MsgError = Sql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same join as Lista_Atributos_Articulo, but with no Tipo filter, so it returns every
    ''' attribute linked to the article; Tipo_Atributo is not filled in.
    ''' </summary>
    Public Function Lista_Todos_Atributos_Articulo(ByVal Articulo As TRegArticulo, ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegArticuloAtributo)
        Try
            Dim Lista As New List(Of TRegArticuloAtributo)

            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id", "Id"))
            Sql.Selected(New TField("A", "Atributo_Id", "AtributoId"))
            Sql.Selected(New TField("B", "Nombre", "NombreAtributo"))

            Sql.From(New TFrom("Articulo_Atributo", "A", True))
            Sql.From(New TFrom("Atributo", "B", True))

            'si esta presente este filtro 
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Articulo.Articulo_Id))
            Sql.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TField("B", "Atributo_Id"))

            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then

                    Lista = (From A In Sql.Data.Rows
                            Select New TRegArticuloAtributo With
                            {
                                 .Id = A("Id"),
                                 .Atributo_Nombre = A("NombreAtributo"),
                                 .Atributo_Id = A("AtributoId")
                                }).ToList()

                End If

                Return Lista

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Lista")
                Me._MsgError = Sql.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Finds the key of the link for the article, attribute and company held in _Cols. On a match
    ''' it writes the key into _Cols.Id and returns True; with no match it returns False and leaves
    ''' _Cols and _MsgError as they were.
    ''' </summary>
    Public Function GetIdPorAtributo() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Articulo_Atributo_Id", "Id"))

            Sql.From(New TFrom("Articulo_Atributo", "A", True))

            'si esta presente este filtro 
            Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Sql.Where(New TField("Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Atributo_Id))
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If Sql.Open Then
                If Sql.Data.Rows.Count > 0 Then
                    ' The result is added to _Data without a call to Clear first. If several rows
                    ' match, only the first one is used.
                    _Data.Tables.Add(Sql.Data)
                    Dim a As DataRow = Sql.Data.Rows(0)
                    _Cols.Id = a("Id")
                    Return True
                Else

                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Lista")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "METODOS AUXILIARES"
    ''' <summary>
    ''' Always 0; keys for this table come from the database identity, which Insert reads back.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into a freshly initialized record. The caller must
    ''' have placed a non-empty table there first, as ListKey does.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim A As DataRow = _Data.Tables(0).Rows(0)


        ' Id and Emp_Id are assigned without a DBNull check, so these columns must hold values for
        ' the load to succeed.
        _Cols.Id = A("Articulo_Atributo_Id")
        _Cols.Emp_Id = A("Emp_Id")
        ' IIf evaluates both arguments and returns Object; a NULL becomes "", which is then
        ' converted to the property's type on assignment.
        _Cols.Articulo_Id = IIf(Not IsDBNull(A("Articulo_Id")), A("Articulo_Id"), "")
        _Cols.Atributo_Id = IIf(Not IsDBNull(A("Atributo_Id")), A("Atributo_Id"), "")
        _Cols.Variacion = IIf(Not IsDBNull(A("Variacion")), A("Variacion"), "")
        _Cols.Representa_Imagen = IIf(Not IsDBNull(A("Representar_Imagen")), A("Representar_Imagen"), "")

        A = Nothing

    End Sub
#End Region

End Class
