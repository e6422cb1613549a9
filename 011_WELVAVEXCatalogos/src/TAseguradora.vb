' Keeps rows of the Aseguradora table in step with one in-memory record, _Cols, which Insert and
' Modify write from, Remove deletes by, and ListKey fills through Record_Load. List loads a
' filtered set into the inherited _Data for browsing, and Lista returns the same kind of rows as a
' typed list. When the record's Digita_Poliza_No_Existe flag is set, Insert and Modify also make
' sure the insurer has a reference policy numbered "0". Devuelve_Diagnosticos_Interfaz uses the
' record's interface settings to fetch diagnoses from the external web service and replaces the
' stored ones for the company. Public methods report failure by returning False (Lista returns
' Nothing) and leave the message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Ficohsa
Imports WELVAVEX.MENSAJES


Public Class TAseguradora
    Inherits TManagerTable

    ''' <summary>
    ''' The single current record that every write and read in this class goes through; it starts as
    ''' a new instance.
    ''' </summary>
    Private _Cols As New TRegAseguradora

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the live _Cols object rather than a copy, so callers fill fields through Col before
    ''' calling Insert or Modify; assigning Col swaps the object all methods read.
    ''' </summary>
    Public Property Col() As TRegAseguradora
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAseguradora)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes _Cols as a new row without Aseguradora_Id, which comes from the table's identity;
    ''' Emp_Id and Usuario_Id are only ever written here, as Modify leaves them out.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Query As New TInsert(_Transaccion.Conexion)

            Query.Table = "Aseguradora"
            Query.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Query.Into("Aseguradora_Nombre", New TValue(_Cols.Nombre))
            Query.Into("Aseguradora_Activa", New TValue(_Cols.Estado))
            Query.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Query.Into("GrupoObs_Id", New TValue(_Cols.GrupoObs_Id))
            Query.Into("Aseguradora_Imprime_Ticket", New TValue(_Cols.ImprimeTicket))
            Query.Into("Aseguradora_Interfaz_Externa", New TValue(_Cols.Aseguradora_Interfaz_Externa))
            Query.Into("Aseguradora_Nombre_Interfaz", New TValue(_Cols.Aseguradora_Nombre_Interfaz))
            Query.Into("Aseguradora_URL_Interfaz", New TValue(_Cols.Aseguradora_URL_Interfaz))
            Query.Into("Aseguradora_Usuario_Interfaz", New TValue(_Cols.Aseguradora_Usuario_Interfaz))
            Query.Into("Aseguradora_Password_Interfaz", New TValue(_Cols.Aseguradora_Password_Interfaz))
            Query.Into("Aseguradora_Publicacion_Interfaz", New TValue(_Cols.Aseguradora_Publicacion_Interfaz))
            ' The update stamp is the local machine's clock at call time, not a value from _Cols.
            Query.Into("Aseguradora_Fec_Actualizacion", New TValue(Now))
            Query.Into("Aseguradora_Copago_Desc_Financiero", New TValue(_Cols.Copago_Desc_Financiero))
            Query.Into("Aseguradora_Digita_Poliza_No_Existe", New TValue(_Cols.Digita_Poliza_No_Existe))
            Query.Into("Aseguradora_Formula_Copago", New TValue(_Cols.Formula_Copago))
            Query.Into("Aseguradora_Acumula_Monedero", New TValue(_Cols.Acumula_Monedero))
            Query.Into("Doc_Id", New TValue(_Cols.Doc_Id))
            Query.Into("SubDoc_Id", New TValue(_Cols.Subdoc_Id))
            Query.Into("Aseguradora_SubDoc_Defecto", New TValue(_Cols.SubDoc_Defecto))
            Query.Into("Aseguradora_Descuento_Articulo", New TValue(_Cols.Descuento_Articulo))
            Query.Into("Aseguradora_Descuento_Nota", New TValue(_Cols.Descuento_Nota))
            Query.Into("Aseguradora_Imprime_Copago", New TValue(_Cols.Imprime_Copago))
            ' A failed execute is turned into an exception so the one Catch below does the logging
            ' and sets _MsgError.
            If Query.Execute Then


                ' The new key comes from the table's identity, read back with @@IDENTITY for this
                ' session. It must be in _Cols.Id before the manual policy is created, because that
                ' policy is linked through Aseguradora_Id.
                Dim Sel As New TQuery(_Transaccion.Conexion)
                Sel.Selected(New TField("@@IDENTITY"))
                If Sel.Open Then
                    ' @@IDENTITY comes back as a numeric value, hence the CInt before storing it
                    ' as the record key.
                    _Cols.Id = CInt(Sel.Data.Rows(0).Item(0))
                End If

                ' The insurer row is already written at this point, so a failing policy insert
                ' makes Insert return False while that row stays unless the caller's transaction
                ' undoes it.
                If _Cols.Digita_Poliza_No_Existe Then
                    ' _MsgError was set by the helper, so the thrown message is the policy's own
                    ' error text.
                    If Not Insertar_Poliza_Referencia_NoExiste() Then Throw New Exception(_MsgError)
                End If

                Return True

            Else
                Throw New Exception(Query.MSG_Error)
            End If

        Catch ex As Exception

            ' The log entry is labelled "Insert" so entries can be traced to this method.
            Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row matched by Aseguradora_Id alone; Emp_Id and Usuario_Id are not part of the
    ''' SET list, so they keep their inserted values.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim Query As New TUpdate(_Transaccion.Conexion)
            Query.Table = "Aseguradora"
            Query.SetValue("Aseguradora_Nombre", New TValue(_Cols.Nombre))
            Query.SetValue("Aseguradora_Activa", New TValue(_Cols.Estado))
            Query.SetValue("GrupoObs_Id", New TValue(_Cols.GrupoObs_Id))
            Query.SetValue("Aseguradora_Imprime_Ticket", New TValue(_Cols.ImprimeTicket))
            Query.SetValue("Aseguradora_Interfaz_Externa", New TValue(_Cols.Aseguradora_Interfaz_Externa))
            Query.SetValue("Aseguradora_Nombre_Interfaz", New TValue(_Cols.Aseguradora_Nombre_Interfaz))
            Query.SetValue("Aseguradora_URL_Interfaz", New TValue(_Cols.Aseguradora_URL_Interfaz))
            Query.SetValue("Aseguradora_Usuario_Interfaz", New TValue(_Cols.Aseguradora_Usuario_Interfaz))
            Query.SetValue("Aseguradora_Password_Interfaz", New TValue(_Cols.Aseguradora_Password_Interfaz))
            Query.SetValue("Aseguradora_Publicacion_Interfaz", New TValue(_Cols.Aseguradora_Publicacion_Interfaz))
            Query.SetValue("Aseguradora_Fec_Actualizacion", New TValue(Now))
            Query.SetValue("Aseguradora_Copago_Desc_Financiero", New TValue(_Cols.Copago_Desc_Financiero))
            Query.SetValue("Aseguradora_Digita_Poliza_No_Existe", New TValue(_Cols.Digita_Poliza_No_Existe))
            Query.SetValue("Aseguradora_Formula_Copago", New TValue(_Cols.Formula_Copago))
            Query.SetValue("Aseguradora_Acumula_Monedero", New TValue(_Cols.Acumula_Monedero))
            Query.SetValue("Doc_Id", New TValue(_Cols.Doc_Id))
            Query.SetValue("SubDoc_Id", New TValue(_Cols.Subdoc_Id))
            Query.SetValue("Aseguradora_SubDoc_Defecto", New TValue(_Cols.SubDoc_Defecto))
            Query.SetValue("Aseguradora_Descuento_Articulo", New TValue(_Cols.Descuento_Articulo))
            Query.SetValue("Aseguradora_Descuento_Nota", New TValue(_Cols.Descuento_Nota))
            Query.SetValue("Aseguradora_Imprime_Copago", New TValue(_Cols.Imprime_Copago))
            Query.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Query.Execute Then

                ' The existence check first keeps repeated saves from adding a second "0" policy;
                ' clearing the flag does not remove a policy created earlier.
                If _Cols.Digita_Poliza_No_Existe Then
                    ' Existe_Poliza_Referencia_NoExiste rethrows query failures, so they land in
                    ' the Catch below and are logged under "Modify".
                    If Not Existe_Poliza_Referencia_NoExiste() Then
                        If Not Insertar_Poliza_Referencia_NoExiste() Then Throw New Exception(_MsgError)
                    End If
                End If

                Return True

            Else
                Throw New Exception(Query.MSG_Error)
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by both Emp_Id and Aseguradora_Id, so _Cols must carry the right company as well as
    ''' the key; linked policies and diagnoses are not touched here.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            Dim Query As New TDelete(_Transaccion.Conexion)
            Query.Table = "Aseguradora"
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Query.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "Remove")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' This Catch labels the log entry with ex.Source instead of the method name used in
            ' the failed-execute branch above.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one insurer by Aseguradora_Id (no company filter) into _Data and then into _Cols;
    ''' returns True only when a row is found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            ' Columns are selected without aliases so their names match what Record_Load reads.
            Query.Selected(New TField("A", "Aseguradora_Id"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Aseguradora_Nombre"))
            Query.Selected(New TField("A", "Aseguradora_Activa"))
            Query.Selected(New TField("A", "Usuario_Id"))
            Query.Selected(New TField("A", "GrupoObs_Id"))
            Query.Selected(New TField("A", "Aseguradora_Imprime_Ticket"))
            Query.Selected(New TField("A", "Aseguradora_Interfaz_Externa"))
            Query.Selected(New TField("A", "Aseguradora_Nombre_Interfaz"))
            Query.Selected(New TField("A", "Aseguradora_URL_Interfaz"))
            Query.Selected(New TField("A", "Aseguradora_Usuario_Interfaz"))
            Query.Selected(New TField("A", "Aseguradora_Password_Interfaz"))
            Query.Selected(New TField("A", "Aseguradora_Publicacion_Interfaz"))
            Query.Selected(New TField("A", "Aseguradora_Copago_Desc_Financiero"))
            Query.Selected(New TField("A", "Aseguradora_Digita_Poliza_No_Existe"))
            Query.Selected(New TField("A", "Aseguradora_Formula_Copago"))
            Query.Selected(New TField("A", "Aseguradora_Acumula_Monedero"))
            Query.Selected(New TField("A", "Doc_Id"))
            Query.Selected(New TField("A", "SubDoc_Id"))
            Query.Selected(New TField("A", "Aseguradora_SubDoc_Defecto"))
            Query.Selected(New TField("A", "Aseguradora_Descuento_Articulo"))
            Query.Selected(New TField("A", "Aseguradora_Descuento_Nota"))
            Query.Selected(New TField("A", "Aseguradora_Imprime_Copago"))

            Query.From(New TFrom("Aseguradora", "A", True))
            Query.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Query.Open Then

                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes the table just added sit at Tables(0), which is the one
                    ' Record_Load reads.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                Else
                    ' No row sets _Eof, a message, and resets _Cols through Initialize, and it
                    ' returns False, the same as a query error; callers can only tell them apart
                    ' by _Eof.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Fills _Data with a short column set for listing and resets _Cols, so no single record is
    ''' loaded afterwards; an empty result still returns True with _Eof set.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try


            Dim Query As New TQuery(_Transaccion.Conexion)
            ' Aseguradora_Id is aliased to Id here, so these rows do not have the column names
            ' Record_Load expects.
            Query.Selected(New TField("A", "Aseguradora_Id", "Id"))
            Query.Selected(New TField("A", "Aseguradora_Nombre", "Aseguradora_Nombre"))
            Query.Selected(New TField("A", "Aseguradora_Activa", "Aseguradora_Activa"))
            Query.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            Query.Selected(New TField("A", "GrupoObs_Id", "GrupoObs_Id"))
            Query.Selected(New TField("A", "Aseguradora_Imprime_Ticket", "Aseguradora_Imprime_Ticket"))

            Query.From(New TFrom("Aseguradora", "A", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Only the Nombre and Campo_Id filter types are handled here; any other TipoFiltro
            ' value leaves just the company filter.
            If Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "Aseguradora_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Campo_Id Then
                Query.Where(New TField("A", "Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Query.OrdenBy(New TField("A", "Aseguradora_Nombre"), TipoOrden.Ascendente)
            If Query.Open Then
                ' _Eof is True when the query returned no rows, for example RowCount 0.
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns the insurers matching the filter as new TRegAseguradora objects with six fields
    ''' filled; an empty result gives an empty list, a failure gives Nothing, so callers must check
    ''' for both.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegAseguradora)


        Try

            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Lst As New List(Of TRegAseguradora)

            Query.Selected(New TField("A", "Aseguradora_Id", "Id"))
            Query.Selected(New TField("A", "Aseguradora_Nombre", "Aseguradora_Nombre"))
            Query.Selected(New TField("A", "Aseguradora_Activa", "Aseguradora_Activa"))
            Query.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            Query.Selected(New TField("A", "GrupoObs_Id", "GrupoObs_Id"))
            Query.Selected(New TField("A", "Aseguradora_Imprime_Ticket", "Aseguradora_Imprime_Ticket"))

            Query.From(New TFrom("Aseguradora", "A", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "Aseguradora_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Campo_Id Then
                Query.Where(New TField("A", "Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.NombreConID Then
                ' The filtered text is the id converted to varchar followed by the name, so id 12
                ' with name "Salud" is matched as "12Salud" and one search term can hit either
                ' part; only active insurers qualify.
                Query.Where(New TField("convert(varchar,A.Aseguradora_Id) + A.Aseguradora_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Query.Where(New TField("A", "Aseguradora_Activa"), OperadoresFiltros.Igual, New TValue(True))
            ElseIf Param.TipoFiltro = TParam.Activas Then
                ' Activas adds only the active-flag condition on top of the company filter.
                Query.Where(New TField("A", "Aseguradora_Activa"), OperadoresFiltros.Igual, New TValue(True))
            End If
            Query.OrdenBy(New TField("A", "Aseguradora_Nombre"), TipoOrden.Ascendente)
            If Query.Open Then
                ' Rows are cast to Object, so A("Id") resolves to the DataRow indexer at run time,
                ' using the aliases from the select list.
                Lst = (From A In Query.Data.Rows.Cast(Of Object) Select New TRegAseguradora With {
                                                                .Id = A("Id"),
                                                                .Nombre = A("Aseguradora_Nombre"),
                                                                .Estado = A("Aseguradora_Activa"),
                       .Usuario_Id = A("Usuario_Id"),
                        .GrupoObs_Id = A("GrupoObs_Id"),
                        .ImprimeTicket = A("Aseguradora_Imprime_Ticket")
                                                                }).ToList
            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Return Lst
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Needs a loaded record, because the web-service URL, user, password and publication value are
    ''' all taken from _Cols.
    ''' </summary>
    Public Function Devuelve_Diagnosticos_Interfaz() As Boolean
        Dim Diagnostico As New TDiagnostico(_Transaccion.Conexion)
        ' These objects are built before the Try, so an exception while creating them reaches the
        ' caller instead of being turned into False.
        Dim Prov As New TDiagnosticos(_Cols.Aseguradora_URL_Interfaz, _Cols.Aseguradora_Usuario_Interfaz, _Cols.Aseguradora_Password_Interfaz, _Cols.Aseguradora_Publicacion_Interfaz)
        Dim Diagnosticos() As WSFicohsa.clDiagnosticos

        Try
            ' Only the first element of the returned array is used; a Nothing result or one with
            ' no details leaves stored diagnoses untouched and returns True.
            Diagnosticos = Prov.Devuelve_Diagnosticos()
            If Not IsNothing(Diagnosticos) Then
                ' An empty array makes Diagnosticos(0) throw, which the Catch turns into False.
                If Not IsNothing(Diagnosticos(0).diagnostico) Then
                    If Diagnosticos(0).diagnostico.Length > 0 Then
                        Diagnostico.Col.Emp_Id = _Cols.Emp_Id
                        ' Stored diagnoses are removed before any new one is written, and this
                        ' happens only once the service has returned at least one detail.
                        If Not Diagnostico.Remove() Then Throw New Exception(Diagnostico.MSG_Error)
                        ' The same Diagnostico object is reused, with only code and name changed
                        ' for each insert; a failure partway leaves the earlier deletes and
                        ' inserts already executed.
                        For Each Diag As WSFicohsa.clDetDiagnostico In Diagnosticos(0).diagnostico
                            Diagnostico.Col.Diagnostico_Id = Diag.codDiagnos
                            Diagnostico.Col.Diagnostico_Nombre = Diag.txtDiagnos
                            If Not Diagnostico.Insert() Then Throw New Exception(Diagnostico.MSG_Error)
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception

            ' Unlike the other methods, this Catch does not call Metodos.Save_Msg, so only
            ' _MsgError records the failure.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 because the key is generated by the table's identity and read back in Insert.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Copies the first row of _Data's first table into _Cols; Aseguradora_Id and Emp_Id are taken
    ''' as they are, and every other column falls back to a default when it is DBNull.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Aseguradora_Id")
            _Cols.Emp_Id = .Item("Emp_Id")
            ' IIf evaluates both branches, which is harmless here because reading .Item on a
            ' DBNull column does not throw.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Aseguradora_Nombre")), .Item("Aseguradora_Nombre"), "")
            _Cols.Estado = IIf(Not IsDBNull(.Item("Aseguradora_Activa")), .Item("Aseguradora_Activa"), False)
            _Cols.Usuario_Id = IIf(Not IsDBNull(.Item("Usuario_Id")), .Item("Usuario_Id"), 0)
            _Cols.GrupoObs_Id = IIf(Not IsDBNull(.Item("GrupoObs_Id")), .Item("GrupoObs_Id"), 0)
            _Cols.ImprimeTicket = IIf(Not IsDBNull(.Item("Aseguradora_Imprime_Ticket")), .Item("Aseguradora_Imprime_Ticket"), False)
            _Cols.Aseguradora_Interfaz_Externa = IIf(Not IsDBNull(.Item("Aseguradora_Interfaz_Externa")), .Item("Aseguradora_Interfaz_Externa"), False)
            _Cols.Aseguradora_Nombre_Interfaz = IIf(Not IsDBNull(.Item("Aseguradora_Nombre_Interfaz")), .Item("Aseguradora_Nombre_Interfaz"), "")
            _Cols.Aseguradora_URL_Interfaz = IIf(Not IsDBNull(.Item("Aseguradora_URL_Interfaz")), .Item("Aseguradora_URL_Interfaz"), "")
            _Cols.Aseguradora_Usuario_Interfaz = IIf(Not IsDBNull(.Item("Aseguradora_Usuario_Interfaz")), .Item("Aseguradora_Usuario_Interfaz"), "")
            _Cols.Aseguradora_Password_Interfaz = IIf(Not IsDBNull(.Item("Aseguradora_Password_Interfaz")), .Item("Aseguradora_Password_Interfaz"), "")
            _Cols.Aseguradora_Publicacion_Interfaz = IIf(Not IsDBNull(.Item("Aseguradora_Publicacion_Interfaz")), .Item("Aseguradora_Publicacion_Interfaz"), 0)
            _Cols.Copago_Desc_Financiero = IIf(Not IsDBNull(.Item("Aseguradora_Copago_Desc_Financiero")), .Item("Aseguradora_Copago_Desc_Financiero"), 0)
            _Cols.Digita_Poliza_No_Existe = IIf(Not IsDBNull(.Item("Aseguradora_Digita_Poliza_No_Existe")), .Item("Aseguradora_Digita_Poliza_No_Existe"), 0)
            ' A missing copay formula becomes 1, not 0, unlike the other numeric columns.
            _Cols.Formula_Copago = IIf(Not IsDBNull(.Item("Aseguradora_Formula_Copago")), .Item("Aseguradora_Formula_Copago"), 1)
            _Cols.Acumula_Monedero = IIf(Not IsDBNull(.Item("Aseguradora_Acumula_Monedero")), .Item("Aseguradora_Acumula_Monedero"), False)
            _Cols.Doc_Id = IIf(Not IsDBNull(.Item("Doc_Id")), .Item("Doc_Id"), 0)
            ' The name "Subdoc_Id" differs in case from the selected "SubDoc_Id"; DataRow lookup
            ' by name falls back to a case-insensitive match, so it still finds the column.
            _Cols.Subdoc_Id = IIf(Not IsDBNull(.Item("Subdoc_Id")), .Item("Subdoc_Id"), 0)
            _Cols.SubDoc_Defecto = IIf(Not IsDBNull(.Item("Aseguradora_SubDoc_Defecto")), .Item("Aseguradora_SubDoc_Defecto"), False)
            _Cols.Descuento_Articulo = IIf(Not IsDBNull(.Item("Aseguradora_Descuento_Articulo")), .Item("Aseguradora_Descuento_Articulo"), False)
            _Cols.Descuento_Nota = IIf(Not IsDBNull(.Item("Aseguradora_Descuento_Nota")), .Item("Aseguradora_Descuento_Nota"), False)
            _Cols.Imprime_Copago = IIf(Not IsDBNull(.Item("Aseguradora_Imprime_Copago")), .Item("Aseguradora_Imprime_Copago"), False)

        End With
    End Sub

    ''' <summary>
    ''' Adds the catch-all policy for the current insurer; _Cols.Id must already hold the insurer's
    ''' key, which is why Insert reads the identity first.
    ''' </summary>
    Private Function Insertar_Poliza_Referencia_NoExiste() As Boolean
        Try
            Dim Poliza As New TAseguradoraPoliza(_Transaccion.Conexion)
            Poliza.Col.Aseguradora_Id = _Cols.Id
            Poliza.Col.Nombre = "Póliza Manual"
            Poliza.Col.Estado = True
            Poliza.Col.Usuario_Id = _Cols.Usuario_Id
            ' The policy runs from the date given by Rutinas.GetDate(Now) to the same date 100
            ' years later, covers amounts from 0 to 100,000,000, and has a 0 percent copay.
            Poliza.Col.Fecha_Inicia = Rutinas.GetDate(Now)
            Poliza.Col.Fecha_Finaliza = Rutinas.GetDate(Now).AddYears(100)
            Poliza.Col.Monto_Minimo = 0
            Poliza.Col.Monto_Maximo = 100000000
            ' Number "0" is the value Existe_Poliza_Referencia_NoExiste looks for, so both must
            ' stay the same.
            Poliza.Col.Numero = "0"
            Poliza.Col.Porcentaje_Copago = 0
            Poliza.Col.Solicita_Copago = True
            Poliza.Col.Digita_Afiliado = True
            If Not Poliza.Insert Then
                Throw New Exception(Poliza.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            ' Logged under the label "Insertar_Poliza_Manual", not this method's name, so log
            ' searches must use that label.
            Metodos.Save_Msg(Me, ex.Message, "Insertar_Poliza_Manual")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the insurer already has a policy numbered "0"; query errors are raised, not
    ''' logged here, so the caller's Catch handles them.
    ''' </summary>
    Private Function Existe_Poliza_Referencia_NoExiste() As Boolean
        Try

            Dim Poliza As New TAseguradoraPoliza(_Transaccion.Conexion)
            Poliza.Col.Aseguradora_Id = _Cols.Id
            Poliza.Col.Numero = "0"
            ' Existe_Numero answers False on a failed query too; only its message tells them apart.
            Existe_Poliza_Referencia_NoExiste = Poliza.Existe_Numero
            If Poliza.MSG_Error <> "" Then Throw New Exception(Poliza.MSG_Error)

        Catch ex As Exception

            ' A bare Throw passes the exception on with its original stack trace; this Try adds no
            ' handling of its own.
            Throw
        End Try
    End Function

End Class
