' Maps rows of the Departamento table, keyed by company (Emp_Id) and department number (Depto_Id),
' onto the TRegDepartamento record held in _Cols. Callers fill Col and then call Insert, Modify,
' Remove or Modify_Imagenes, which build command objects on the inherited transaction connection.
' ListKey loads one row into _Data and copies it back into Col through Record_Load. List leaves
' id/name rows in _Data, while Lista, Lista_Departamento_General and Departamento_ListaEcommerce
' return typed lists. Failures are reported through Save_Msg and _MsgError, with False or Nothing
' returned to the caller.
Imports System.Windows.Forms
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TDepartamento
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Current record. Every command reads its keys and values from it, and ListKey, List and
    ''' Record_Load reset or overwrite it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegDepartamento
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegDepartamento
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegDepartamento)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the new key before the INSERT, so after a successful call Col.Depto_Id holds the
    ''' number that was stored.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Cmd As New TInsert(_Transaccion.Conexion)
            ' Numbering is per company (see GetNext_Identity). If that query fails it throws, and
            ' the Catch below turns the error into a False result.
            _Cols.Depto_Id = CInt(GetNext_Identity())
            With Cmd
                .Table = "Departamento"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Depto_Id", New TValue(_Cols.Depto_Id))
                .Into("Depto_Nombre", New TValue(_Cols.Nombre))
                .Into("Depto_Etiqueta_Titulo", New TValue(_Cols.Etiqueta_Titulo))
                .Into("Depto_Meta_Descripcion", New TValue(_Cols.Meta_Descripcion))
                ' The update timestamp comes from the local clock of the machine running this
                ' code, not from the database server.
                .Into("Depto_Fec_Actualizacion", New TValue(Now))
            End With
            ' Execute reports failure by returning False and filling MSG_Error rather than by
            ' throwing, so both branches need to record the message.
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Insert")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the name, title label, meta description and timestamp. The keys only select the
    ''' row, and the image paths are changed separately by Modify_Imagenes.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            With Cmd
                .Table = "Departamento"
                .SetValue("Depto_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Depto_Etiqueta_Titulo", New TValue(_Cols.Etiqueta_Titulo))
                .SetValue("Depto_Meta_Descripcion", New TValue(_Cols.Meta_Descripcion))
                .SetValue("Depto_Fec_Actualizacion", New TValue(Now))
                ' Both keys are filtered because Depto_Id is numbered separately within each
                ' company, so the same Depto_Id can appear under several Emp_Id values.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Depto_Id))
            End With
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Modify")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single department named by the Emp_Id/Depto_Id pair in Col. Only the keys are
    ''' needed; the other fields of Col are ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Cmd As New TDelete(_Transaccion.Conexion)
            With Cmd
                .Table = "Departamento"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Depto_Id))
            End With
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Remove")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one department by its full key, including both image columns, so that Record_Load can
    ''' fill every field of Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Consulta As New TQuery(_Transaccion.Conexion)
        Try
            With Consulta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Depto_Id"))
                .Selected(New TField("A", "Depto_Nombre"))
                .Selected(New TField("A", "Depto_Etiqueta_Titulo"))
                .Selected(New TField("A", "Depto_Meta_Descripcion"))
                .Selected(New TField("A", "Depto_Imagen_Menu"))
                .Selected(New TField("A", "Depto_Imagen_Header"))
                .From(New TFrom("Departamento", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Depto_Id))
            End With
            If Consulta.Open Then
                ' Record_Load reads _Data.Tables(0).Rows(0), so it may only run once the result
                ' table has been added and holds at least one row.
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()
                    Return True
                Else
                    ' A query that succeeds but finds nothing still returns False. Callers can
                    ' tell it apart from a database error by _Eof being True and _MsgError reading
                    ' "No hay datos".
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces a grid-style result in _Data with the columns aliased Id and Nombre. It returns
    ''' True even when no rows match, and then _Eof is True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Resultado As New TQuery(_Transaccion.Conexion)
            With Resultado
                .Selected(New TField("A", "Depto_Id", "Id"))
                .Selected(New TField("A", "Depto_Nombre", "Nombre"))
                .From(New TFrom("Departamento", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                ' TipoFiltro chooses the extra condition: Filtro gives a similarity match on the
                ' name, Id gives an exact match on Depto_Id, and any other value lists every
                ' department of the company.
                If Param.TipoFiltro = TParam.Filtro Then
                    .Where(New TField("Depto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                .OrdenBy(New TField("A", "Depto_Nombre"), TipoOrden.Ascendente)
            End With
            If Resultado.Open Then
                _Eof = (Resultado.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Resultado.Data)
                _MsgError = ""
                ' Col is reset because the listed rows are not loaded into it, so stale values
                ' from an earlier ListKey cannot remain.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Resultado.MSG_Error, "List")
                _MsgError = Resultado.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same filter rules as List, but the rows are returned as TRegDepartamento objects. With zero
    ''' rows it returns an empty list; if the query fails or throws it returns Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDepartamento)
        Try
            Dim Resultado As New TQuery(_Transaccion.Conexion)
            Dim ListaResultado As New List(Of WELVAVEX.AccesoTablas.TRegDepartamento)
            With Resultado
                .Selected(New TField("A", "Depto_Id", "Id"))
                .Selected(New TField("A", "Depto_Nombre", "Nombre"))
                .Selected(New TField("A", "Depto_Etiqueta_Titulo", "EtiquetaTitulo"))
                .Selected(New TField("A", "Depto_Meta_Descripcion", "MetaDescripcion"))
                .Selected(New TField("A", "Depto_Imagen_Header", "ImagenEncabezado"))
                .Selected(New TField("A", "Depto_Imagen_Menu", "ImagenMenu"))
                .From(New TFrom("Departamento", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Filtro Then
                    .Where(New TField("Depto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
                .OrdenBy(New TField("A", "Depto_Nombre"), TipoOrden.Ascendente)
            End With
            If (Resultado.Open) Then
                If (Resultado.RowCount > 0) Then
                    ' Columns are read by their aliases. Id and Nombre are converted directly,
                    ' while the four nullable text columns become "" when they are DBNull. Emp_Id
                    ' is not selected, so it keeps its default in each item.
                    ListaResultado = (From A In Resultado.Data.Rows
                                      Select New WELVAVEX.AccesoTablas.TRegDepartamento With {
                                          .Depto_Id = CInt(A("Id")),
                                          .Nombre = CStr(A("Nombre")),
                                          .Etiqueta_Titulo = If(IsDBNull(A("EtiquetaTitulo")), "", CStr(A("EtiquetaTitulo"))),
                                          .Meta_Descripcion = If(IsDBNull(A("MetaDescripcion")), "", CStr(A("MetaDescripcion"))),
                                          .Imagen_Path_Encabezado = If(IsDBNull(A("ImagenEncabezado")), "", CStr(A("ImagenEncabezado"))),
                                          .Imagen_Path_Menu = If(IsDBNull(A("ImagenMenu")), "", CStr(A("ImagenMenu")))}).ToList
                End If
            Else
                ListaResultado = Nothing
            End If
            Return ListaResultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Takes the company from Col.Emp_Id instead of a parameter, so Col must be set first. No name
    ''' filter and no ordering are applied. It returns an empty list for zero rows and Nothing on
    ''' failure.
    ''' </summary>
    Public Function Lista_Departamento_General() As List(Of WELVAVEX.AccesoTablas.TRegDepartamento)
        Try
            Dim Resultado As New TQuery(_Transaccion.Conexion)
            Dim ListaResultado As New List(Of WELVAVEX.AccesoTablas.TRegDepartamento)
            With Resultado
                .Selected(New TField("A", "Depto_Id", "Id"))
                .Selected(New TField("A", "Depto_Nombre", "Nombre"))
                .From(New TFrom("Departamento", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            End With
            If (Resultado.Open) Then
                If (Resultado.RowCount > 0) Then
                    ListaResultado = (From A In Resultado.Data.Rows
                                      Select New WELVAVEX.AccesoTablas.TRegDepartamento With {
                                          .Depto_Id = CInt(A("Id")),
                                          .Nombre = CStr(A("Nombre"))}).ToList
                End If
            Else
                ListaResultado = Nothing
            End If
            Return ListaResultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Updates one image path at a time. Imagen_Tipo "1" writes the header path and "2" writes the
    ''' menu path. Unlike Modify, it leaves Depto_Fec_Actualizacion unchanged.
    ''' </summary>
    Public Function Modify_Imagenes() As Boolean
        Try
            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            With Cmd
                .Table = "Departamento"

                If _Cols.Imagen_Tipo = "1" Then
                    .SetValue("Depto_Imagen_Header", New TValue(_Cols.Imagen_Path_Encabezado))
                ElseIf _Cols.Imagen_Tipo = "2" Then
                    .SetValue("Depto_Imagen_Menu", New TValue(_Cols.Imagen_Path_Menu))
                End If
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Depto_Id))
            End With
            If Cmd.Execute Then
                Return True
            Else
                Save_Msg(Me, Cmd.MSG_Error, "Modify_Imagenes")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Initialize runs first so no field keeps a value from an earlier record. Only the first row
    ''' of the first table is read, and DBNull text columns become "".
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Depto_Id = CInt(.Item("Depto_Id"))
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Depto_Nombre")), .Item("Depto_Nombre"), "")
            _Cols.Etiqueta_Titulo = IIf(Not IsDBNull(.Item("Depto_Etiqueta_Titulo")), .Item("Depto_Etiqueta_Titulo"), "")
            _Cols.Meta_Descripcion = IIf(Not IsDBNull(.Item("Depto_Meta_Descripcion")), .Item("Depto_Meta_Descripcion"), "")
            _Cols.Imagen_Path_Encabezado = IIf(Not IsDBNull(.Item("Depto_Imagen_Header")), .Item("Depto_Imagen_Header"), "")
            _Cols.Imagen_Path_Menu = IIf(Not IsDBNull(.Item("Depto_Imagen_Menu")), .Item("Depto_Imagen_Menu"), "")
        End With
    End Sub

    ''' <summary>
    ''' Returns one more than the highest Depto_Id of the current company. For example, if the
    ''' highest is 7 it returns 8. A company with no departments gets a MAX of DBNull, which yields
    ''' 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Resutado As New TQuery(_Transaccion.Conexion)
        With Resutado
            .Selected(New TMax(New TField("A", "Depto_Id"), "Maximo"))
            .From(New TFrom("Departamento", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        End With
        If Resutado.Open Then
            If IsDBNull(Resutado.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Item returns Object, so the addition is resolved at run time before the value is
                ' returned as Long.
                Return Resutado.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Unlike the public methods, this one throws on failure, which lets Insert stop before
            ' building its command.
            Throw New Exception(Resutado.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Takes the company as an argument instead of from Col, and copies Emp_Id into each item. The
    ''' rows are not ordered. It returns an empty list for zero rows and Nothing on failure.
    ''' </summary>
    Public Function Departamento_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegDepartamento)
        Try
            Dim Resultado As New TQuery(_Transaccion.Conexion)
            Dim ListaResultado As New List(Of WELVAVEX.AccesoTablas.TRegDepartamento)

            With Resultado
                .Selected(New TField("A", "Emp_Id", "EmpId"))
                .Selected(New TField("A", "Depto_Id", "Id"))
                .Selected(New TField("A", "Depto_Nombre", "Nombre"))
                .From(New TFrom("Departamento", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            End With

            If (Resultado.Open) Then
                If (Resultado.RowCount > 0) Then
                    ListaResultado = (From A In Resultado.Data.Rows
                                      Select New WELVAVEX.AccesoTablas.TRegDepartamento With {
                                          .Emp_Id = CInt(A("EmpId")),
                                          .Depto_Id = CInt(A("Id")),
                                          .Nombre = CStr(A("Nombre"))}).ToList
                End If
            Else
                ListaResultado = Nothing
            End If

            Return ListaResultado

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try


    End Function

End Class
