' Handles reading and writing company-scoped questions in the Preguntas table, and their links to
' branches in Preguntas_x_Sucursal. Each operation builds a TQuery, TInsert, TUpdate or TDelete on
' the inherited transaction's connection. Single-record operations take their keys and values from
' the _Cols record, which ListKey refills through Record_Load. Listing methods replace the
' inherited _Data set with their results and set _Eof. On failure the public methods log through
' MENSAJES.Metodos.Save_Msg, keep the text in _MsgError and return False or Nothing instead of
' throwing. Branch links flow from ObtenerNiveles through Obtener_Localizaciones to
' Salvar_Localizaciones or InsertSucursales, which delete the question's links for one CEDI kind
' and then insert the chosen set.
Imports WELVAVEX.AccesoDatos

Public Class TPreguntas
        Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' The connection is handed to the base class; every statement below is built on
    ''' Me._Transaccion.Conexion, an inherited member, so it runs on whatever connection and
    ''' transaction the base class holds.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The current question record. Insert, Modify, Remove, ListKey, ListaSucursalesXPregunta and
    ''' InsertSucursales read their keys and values from it; ListKey, List and ObtenerNiveles reset
    ''' or refill it.
    ''' </summary>
    Private _Cols As New AccesoTablas.TRegPreguntas

    ''' <summary>
    ''' Exposes the record itself, so setting Col replaces the instance every method reads from, and
    ''' changes made through the getter are seen by the next call.
    ''' </summary>
    Public Property Col() As AccesoTablas.TRegPreguntas
        Get
            Return Me._Cols
        End Get

        Set(value As AccesoTablas.TRegPreguntas)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts the question held in _Cols and returns True on success; the caller must fill Emp_id
    ''' first, because the new id is numbered within that company.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        ' Built before the Try, so a failure constructing it escapes to the caller instead of
        ' being logged.
        Dim Upd As New TInsert(Me._Transaccion.Conexion)

        Try
            ' The id is assigned before the insert and written back into _Cols, so after a
            ' successful call the caller reads the new key from Col.Pregunta_id. If
            ' GetNext_Identity throws, the catch logs the error and returns False before any row
            ' is written.
            Me._Cols.Pregunta_id = Me.GetNext_Identity

            Upd.Table = "Preguntas"
            Upd.Into("Emp_id", New TValue(Me._Cols.Emp_id))
            Upd.Into("Pregunta_id", New TValue(Me._Cols.Pregunta_id))
            Upd.Into("Pregunta_Descripcion", New TValue(Me._Cols.Descripcion))
            Upd.Into("Pregunta_Tipo", New TValue(Me._Cols.Tipo))
            Upd.Into("Pregunta_Activa", New TValue(Me._Cols.Activa))
            Upd.Into("Pregunta_Fecha_Inicial", New TValue(Me._Cols.Fecha_Inicial))
            Upd.Into("Pregunta_Fecha_Final", New TValue(Me._Cols.Fecha_Final))
            ' The update stamp comes from the application machine's clock at call time, not from a
            ' value supplied in _Cols.
            Upd.Into("Pregunta_Fec_Actualizacion", New TValue(Now))

            If Upd.Execute() Then
                Return True
            Else
                ' Execute reports failure by returning False, not by throwing, so its message is
                ' copied into _MsgError here as well as logged.
                MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Insert")
                Me._MsgError = Upd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the editable columns of one existing question. Emp_id and Pregunta_id are used only
    ''' to locate the row, so a question's key cannot be changed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New TUpdate(Me._Transaccion.Conexion)

            Upd.Table = "Preguntas"
            Upd.SetValue("Pregunta_Descripcion", New TValue(Me._Cols.Descripcion))
            Upd.SetValue("Pregunta_Tipo", New TValue(Me._Cols.Tipo))
            Upd.SetValue("Pregunta_Activa", New TValue(Me._Cols.Activa))
            Upd.SetValue("Pregunta_Fecha_Inicial", New TValue(Me._Cols.Fecha_Inicial))
            Upd.SetValue("Pregunta_Fecha_Final", New TValue(Me._Cols.Fecha_Final))
            Upd.SetValue("Pregunta_Fec_Actualizacion", New TValue(Now))

            ' Both key conditions are needed because ids repeat across companies; filtering on
            ' Pregunta_id alone would update the same id in every company.
            Upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Upd.Where(New TField("Pregunta_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pregunta_id))

            If Upd.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Modify")
                Me._MsgError = Upd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes one question. Its branch links are deleted first, then the question itself.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' When the link delete fails, PreguntaXSucursal_Remove has already logged it and set
            ' _MsgError, and the question row is left in place.
            If Me.PreguntaXSucursal_Remove() Then
                Dim Upd As New TDelete(Me._Transaccion.Conexion)
                Upd.Table = "Preguntas"

                Upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
                Upd.Where(New TField("Pregunta_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pregunta_id))

                If Upd.Execute() Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "Remove")
                    Me._MsgError = Upd.MSG_Error
                    Return False
                End If
            End If
            ' Reached only when the link delete failed.
            Return False
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one question by Emp_id and Pregunta_id from _Cols and copies it back into _Cols.
    ''' Returns False both when nothing matches and when the query fails; _Eof tells the two apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consult As New TQuery(Me._Transaccion.Conexion)
            Consult.Selected(New TField("A", "Emp_id"))
            Consult.Selected(New TField("A", "Pregunta_id"))
            Consult.Selected(New TField("A", "Pregunta_Descripcion"))
            Consult.Selected(New TField("A", "Pregunta_Tipo"))
            Consult.Selected(New TField("A", "Pregunta_Activa"))
            Consult.Selected(New TField("A", "Pregunta_Fecha_Inicial"))
            Consult.Selected(New TField("A", "Pregunta_Fecha_Final"))

            ' The third TFrom argument is True in every source built here; its meaning lies in
            ' TFrom.
            Consult.From(New TFrom("Preguntas", "A", True))

            Consult.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Consult.Where(New TField("A", "Pregunta_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pregunta_id))

            If Consult.Open Then
                If Consult.RowCount > 0 Then
                    Me._Eof = False
                    ' The previous result set is cleared before the new table is added, so
                    ' Record_Load always reads the row just fetched from table 0.
                    Me.Clear()
                    Me._Data.Tables.Add(Consult.Data)
                    ' Overwrites every field of _Cols with the values stored in the database.
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    ' With no match, _Cols is reset, so the keys that were searched for are no
                    ' longer held in it.
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Consult.MSG_Error, "ListKey")
                Me._MsgError = Consult.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills _Data with the id and description of every question of Param.Empresa; Param's other
    ''' filter fields are not used.
    ''' </summary>
    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Consult As New TQuery(Me._Transaccion.Conexion)
            Consult.Selected(New TField("A", "Pregunta_id", "Id"))
            ' The display alias carries an accent, unlike the one in Lista, which must match the
            ' name its row mapping reads.
            Consult.Selected(New TField("A", "Pregunta_Descripcion", "Descripción"))

            Consult.From(New TFrom("Preguntas", "A", True))

            Consult.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Consult.Open Then
                ' An empty result still counts as success: True is returned and only _Eof records
                ' that no rows came back.
                Me._Eof = If(Consult.RowCount <= 0, True, False)
                Me.Clear()
                Me._Data.Tables.Add(Consult.Data)
                Me._MsgError = ""
                ' _Cols is reset because the loaded rows are a list, not a single current record.
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Consult.MSG_Error, "List")
                Me._MsgError = Consult.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns questions as records with only Pregunta_id and Descripcion set. The result is an
    ''' empty list when nothing matches and Nothing when the query fails, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegPreguntas)
        Try
            Dim Consult As New TQuery(Me._Transaccion.Conexion)
            Dim Rtn As New List(Of AccesoTablas.TRegPreguntas)
            Consult.Selected(New TField("A", "Pregunta_id", "Id"))
            ' The alias "Descripcion" must match the DS("Descripcion") lookup in the mapping
            ' below, or every row would fail to map.
            Consult.Selected(New TField("A", "Pregunta_Descripcion", "Descripcion"))

            Consult.From(New TFrom("Preguntas", "A", True))

            Consult.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' TipoFiltro narrows the company's questions to one id (Key) or to descriptions
            ' matching Param.Nombre through the Parecido operator (Nombre). Any other value
            ' returns every question of the company.
            If Param.TipoFiltro = AccesoTablas.TParam.Key Then
                Consult.Where(New TField("A", "Pregunta_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.Nombre Then
                Consult.Where(New TField("A", "Pregunta_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Consult.OrdenBy(New TField("A", "Pregunta_id"), TipoOrden.Ascendente)
            If Consult.Open Then
                ' Each result row becomes a new record; _Data and _Cols are left untouched.
                Rtn = (From DS In Consult.Data.Rows
                       Select New AccesoTablas.TRegPreguntas With {.Pregunta_id = DS("Id"), .Descripcion = DS("Descripcion")}).ToList()
            Else
                ' Thrown only so the shared catch logs it and returns Nothing.
                Throw New Exception(Consult.MSG_Error)
            End If
            Return Rtn
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the questions that are currently in force for one branch, as two tables in _Data:
    ''' "NivelCalidad" holds option-type questions and "SINO" holds yes/no ones. Both tables have
    ''' the same columns.
    ''' </summary>
    Public Function List_Preguntas(ByVal pEmp_id As Integer, ByVal pSuc_Id As Integer) As Boolean
        Try
            ' Cleared once at the start, so a failure on the second query leaves only the first
            ' table in _Data.
            Me.Clear()
            Dim Qy1 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Dim Qy2 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            'Preguntas tipo opciones
            Qy1.Selected(New TField("A", "Pregunta_id"))
            Qy1.Selected(New TField("A", "Pregunta_Descripcion"))
            Qy1.Selected(New TField("A", "Pregunta_Tipo"))
            Qy1.Selected(New TField("A", "Pregunta_Activa"))
            Qy1.Selected(New TField("A", "Pregunta_Fecha_Inicial"))
            Qy1.Selected(New TField("A", "Pregunta_Fecha_Final"))

            Qy1.From(New TFrom("Preguntas", "A", True))
            Qy1.From(New TFrom("Preguntas_x_Sucursal", "B", True))

            Qy1.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Qy1.Where(New TField("A", "Pregunta_Tipo"), OperadoresFiltros.Igual, New TValue(AccesoTablas.TipoPreguntas.Opcion))
            ' A question qualifies only if it is active and the current moment lies within its
            ' start and end dates, both ends included. For example, one ending exactly at Now
            ' still appears.
            Qy1.Where(New TField("A", "Pregunta_Activa"), OperadoresFiltros.Igual, New TValue(1))
            Qy1.Where(New TField("A", "Pregunta_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now))
            Qy1.Where(New TField("A", "Pregunta_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))
            ' Table B is joined through these Where conditions, so only questions linked to
            ' pSuc_Id in Preguntas_x_Sucursal are returned.
            Qy1.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Qy1.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Qy1.Where(New TField("B", "Pregunta_id"), OperadoresFiltros.Igual, New TField("A", "Pregunta_Id"))

            If Qy1.Open Then
                Me._Eof = If(Qy1.RowCount <= 0, True, False)
                ' Naming the table lets callers fetch each set by name instead of by position.
                Qy1.Data.TableName = "NivelCalidad"
                Me._Data.Tables.Add(Qy1.Data)
                Me._MsgError = ""
            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy1.MSG_Error, "List_Preguntas")
                Me._MsgError = Qy1.MSG_Error
                Return False
            End If

            'Preguntas tipo Si/No
            Qy2.Clear()
            Qy2.Selected(New TField("A", "Pregunta_id"))
            Qy2.Selected(New TField("A", "Pregunta_Descripcion"))
            Qy2.Selected(New TField("A", "Pregunta_Tipo"))
            Qy2.Selected(New TField("A", "Pregunta_Activa"))
            Qy2.Selected(New TField("A", "Pregunta_Fecha_Inicial"))
            Qy2.Selected(New TField("A", "Pregunta_Fecha_Final"))

            Qy2.From(New TFrom("Preguntas", "A", True))
            Qy2.From(New TFrom("Preguntas_x_Sucursal", "B", True))

            Qy2.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Qy2.Where(New TField("A", "Pregunta_Tipo"), OperadoresFiltros.Igual, New TValue(AccesoTablas.TipoPreguntas.SiNo))
            Qy2.Where(New TField("A", "Pregunta_Activa"), OperadoresFiltros.Igual, New TValue(1))
            Qy2.Where(New TField("A", "Pregunta_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now))
            Qy2.Where(New TField("A", "Pregunta_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))
            Qy2.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Qy2.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Qy2.Where(New TField("B", "Pregunta_id"), OperadoresFiltros.Igual, New TField("A", "Pregunta_Id"))

            If Qy2.Open Then
                ' This overwrites the flag set for the first query, so after a successful return
                ' _Eof says only whether the yes/no set is empty. Check the NivelCalidad table's
                ' row count for the option set.
                Me._Eof = If(Qy2.RowCount <= 0, True, False)
                Qy2.Data.TableName = "SINO"
                Me._Data.Tables.Add(Qy2.Data)
                Me._MsgError = ""
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy2.MSG_Error, "List_Preguntas")
                Me._MsgError = Qy2.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists every branch from ObtenerNiveles and marks in its Asociado column those already linked
    ''' to question Param.Id. Returns True even when no branch exists, with an empty table 0.
    ''' </summary>
    Public Function Obtener_Localizaciones(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Try
            If ObtenerNiveles(Param) Then
                ' With no branches there is nothing to mark, and the result is still True.
                If Not Me._Eof Then
                    ' One query object is reused for all rows and cleared at the top of each pass,
                    ' so conditions from the previous branch do not accumulate.
                    Dim Consult As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

                    ' Runs one lookup per branch. Rows that are not linked keep the False set by
                    ' ObtenerNiveles.
                    For Each DR As DataRow In Me._Data.Tables(0).Rows
                        ' Errors are caught per branch: a failing lookup is logged and the loop
                        ' goes on, so the method can return True with some branches left unmarked.
                        Try
                            Consult.Clear()
                            Consult.Selected(New WELVAVEX.AccesoDatos.TField("A", "Pregunta_Id"))

                            Consult.From(New WELVAVEX.AccesoDatos.TFrom("Preguntas_x_Sucursal", "A", True))

                            Consult.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
                            Consult.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(DR("Suc_id")))
                            Consult.Where(New WELVAVEX.AccesoDatos.TField("A", "Pregunta_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))

                            If Consult.Open Then
                                If Consult.RowCount > 0 Then
                                    ' Allowed because ObtenerNiveles made this column writable.
                                    DR("Asociado") = True
                                End If
                            Else
                                MENSAJES.Metodos.Save_Msg(Me, Consult.MSG_Error, "Obtener_Localizaciones")
                            End If

                        Catch ex As Exception
                            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                            Me._MsgError = ex.Message
                        End Try
                    Next
                End If
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces a question's branch links with the rows in table 0 of _Data. Every row there is
    ''' inserted, so table 0 must hold only the branches to link, with columns Emp_Id, Suc_Id,
    ''' Pregunta_Id and Es_CEDI. With an empty table, reading Rows(0) throws and the catch returns
    ''' False.
    ''' </summary>
    Public Function Salvar_Localizaciones() As Boolean
        Try
            Dim UpdSuc As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            UpdSuc.Table = "Preguntas_x_Sucursal"
            UpdSuc.From(New WELVAVEX.AccesoDatos.TFrom("Preguntas_x_Sucursal", "A", True))
            UpdSuc.From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "B", True))

            ' The company, question and CEDI kind all come from the first row, so every row is
            ' taken to share them.
            UpdSuc.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Data.Tables(0).Rows(0)("Emp_Id")))
            UpdSuc.Where(New WELVAVEX.AccesoDatos.TField("A", "Pregunta_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Data.Tables(0).Rows(0)("Pregunta_Id")))

            ' The join to Sucursal limits the delete to branches whose Suc_Cedi equals Es_CEDI.
            ' Links to branches of the other kind survive; for example, saving the CEDI list
            ' leaves the question's non-CEDI links in place.
            UpdSuc.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            UpdSuc.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            UpdSuc.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Cedi"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Data.Tables(0).Rows(0)("Es_CEDI")))

            If UpdSuc.Execute Then
                Dim InsSuc As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
                Dim DR As DataRow = Nothing

                ' One insert per row. The first failure returns False at once, and the links
                ' inserted before it are not undone by this method.
                For Each DR In Me._Data.Tables(0).Rows
                    ' The table name is set again on every pass because the object is cleared
                    ' after each successful insert.
                    InsSuc.Table = "Preguntas_x_Sucursal"
                    InsSuc.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(DR("Emp_Id")))
                    InsSuc.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(DR("Suc_Id")))
                    InsSuc.Into("Pregunta_Id", New WELVAVEX.AccesoDatos.TValue(DR("Pregunta_Id")))
                    InsSuc.Into("PxS_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                    If InsSuc.Execute Then
                        InsSuc.Clear()
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, InsSuc.MSG_Error, "Salvar_Localizaciones")
                        Me._MsgError = InsSuc.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, UpdSuc.MSG_Error, "Salvar_Localizaciones")
                Me._MsgError = UpdSuc.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the branch links of the question identified by _Cols.Emp_id and _Cols.Pregunta_id.
    ''' The result is an empty list when none exist and Nothing when the query fails.
    ''' </summary>
    Public Function ListaSucursalesXPregunta() As List(Of AccesoTablas.TRegPreguntaXSucursal)
        Try
            Dim Rtn As New List(Of AccesoTablas.TRegPreguntaXSucursal)
            Dim Consult As New TQuery(Me._Transaccion.Conexion)
            Consult.Selected(New TField("A", "Emp_Id"))
            Consult.Selected(New TField("A", "Suc_Id"))
            Consult.Selected(New TField("A", "Pregunta_Id"))

            Consult.From(New TFrom("Preguntas_X_Sucursal", "A", True))

            Consult.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_id))
            Consult.Where(New WELVAVEX.AccesoDatos.TField("A", "Pregunta_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Pregunta_id))

            If Consult.Open Then
                Rtn = (From DS In Consult.Data.Rows
                       Select New AccesoTablas.TRegPreguntaXSucursal With {.Emp_Id = DS("Emp_Id"),
                                                                           .Suc_Id = DS("Suc_Id"),
                                                                           .Pregunta_Id = DS("Pregunta_Id")}).ToList()
            Else
                Throw New Exception(Consult.MSG_Error)
            End If

            Return Rtn
        Catch ex As Exception
            ' The method name is logged as the source here, where most methods log ex.Source.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListaSucursalesXPregunta")
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces the question's links for one branch kind with the active entries of
    ''' _Cols.Sucursales, using the same delete-then-insert order as Salvar_Localizaciones but
    ''' taking its values from _Cols instead of _Data.
    ''' </summary>
    Public Function InsertSucursales(ByVal pEsCedi As Boolean) As Boolean
        Try
            '/ hay que borrar las sucursales grabadas anteriormente
            Dim Upd As New TDelete(Me._Transaccion.Conexion)
            Upd.Table = "Preguntas_x_Sucursal"
            Upd.From(New TFrom("Preguntas_x_Sucursal", "A", True))
            Upd.From(New TFrom("Sucursal", "B", True))

            Upd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Upd.Where(New TField("A", "Pregunta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pregunta_id))

            Upd.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Upd.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' Only links to branches whose Suc_Cedi equals pEsCedi are deleted, so links of the
            ' other kind are kept.
            Upd.Where(New TField("B", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(pEsCedi))

            If Upd.Execute Then
                Dim Ins As New TInsert(Me._Transaccion.Conexion)

                ' Only entries with Activo set become links; the rest stay deleted. Company and
                ' question come from _Cols, and only Suc_Id is read from each entry.
                For Each RegSuc As AccesoTablas.TRegPreguntaXSucursal In Me._Cols.Sucursales.Where(Function(suc) suc.Activo = True)
                    Ins.Table = "Preguntas_x_Sucursal"
                    Ins.Into("Emp_Id", New TValue(Me._Cols.Emp_id))
                    Ins.Into("Suc_Id", New TValue(RegSuc.Suc_Id))
                    Ins.Into("Pregunta_Id", New TValue(Me._Cols.Pregunta_id))
                    Ins.Into("PxS_Fec_Actualizacion", New TValue(Now))
                    ' A failed insert returns False at once, leaving the earlier inserts in place.
                    If Ins.Execute Then
                        Ins.Clear()
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, Ins.MSG_Error, "InsertSucursales")
                        Me._MsgError = Ins.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "InsertSucursales")
                Me._MsgError = Upd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    '/////////////////////////////////////////////////////////////
    '//                 Methods Proteccteds                    ///
    '/////////////////////////////////////////////////////////////
    Protected Function ObtenerNiveles(ByVal Param As AccesoTablas.ParamFilter) As Boolean

        ' Lists every branch under Param.Empresa through the hierarchy Empresa, Nivel1, Nivel2,
        ' Nivel3, Sucursal, keeping only branches whose Suc_CEDI equals Param.EsCedi. It has no
        ' Try, so query-building exceptions reach the caller; Obtener_Localizaciones catches them.
        Dim Consult As New TQuery(Me._Transaccion.Conexion)
        Consult.Selected(New TField("A", "Emp_Id"))
        Consult.Selected(New TField("A", "Emp_Nombre"))
        Consult.Selected(New TField("B", "Nivel1_Id"))
        Consult.Selected(New TField("B", "Nivel1_Nombre"))
        Consult.Selected(New TField("C", "Nivel2_Id"))
        Consult.Selected(New TField("C", "Nivel2_Nombre"))
        Consult.Selected(New TField("D", "Nivel3_Id"))
        Consult.Selected(New TField("D", "Nivel3_Nombre"))
        Consult.Selected(New TField("E", "Suc_Id"))
        Consult.Selected(New TField("E", "Suc_Nombre"))
        ' A constant False column named Asociado is added to every row, for Obtener_Localizaciones
        ' to set per branch.
        Consult.Selected(New TValue(False, "Asociado"))

        Consult.From(New TFrom("Empresa", "A", True))
        Consult.From(New TFrom("Nivel1", "B", True))
        Consult.From(New TFrom("Nivel2", "C", True))
        Consult.From(New TFrom("Nivel3", "D", True))
        Consult.From(New TFrom("Sucursal", "E", True))

        Consult.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

        Consult.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        ' Each level requires an id greater than 0, so rows with id 0 at any level never appear.
        Consult.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))

        Consult.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Consult.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        Consult.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))

        Consult.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Consult.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        Consult.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        Consult.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))

        Consult.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        Consult.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))

        Consult.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
        ' The branch must sit under the same Nivel1, Nivel2 and Nivel3 as the joined row, so each
        ' branch appears once, under its own chain.
        Consult.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        Consult.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        Consult.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

        ' Sorting by names at each level in turn groups branches under their company and levels
        ' for display.
        Consult.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        Consult.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        Consult.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        Consult.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        Consult.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

        If Consult.Open Then
            Me._Eof = If(Consult.RowCount <= 0, True, False)
            Me.Clear()
            Me._Data.Tables.Add(Consult.Data)

            ' Opened for writing because Obtener_Localizaciones assigns DR("Asociado") on these
            ' rows.
            Me._Data.Tables(0).Columns("Asociado").ReadOnly = False
            Me._MsgError = ""
            Me._Cols.Initialize()
            Return True
        Else
            MENSAJES.Metodos.Save_Msg(Me, Consult.MSG_Error, "ObtenerNiveles")
            Me._MsgError = Consult.MSG_Error
            Return False
        End If

    End Function

    '/////////////////////////////////////////////////////////////
    '//                      Methods Privates                 ///
    '/////////////////////////////////////////////////////////////

    Protected Overrides Sub Record_Load()
        ' Fills _Cols from the first row of table 0, which must carry the columns selected by
        ' ListKey. A DBNull in any of them makes its CType throw, and ListKey's catch then returns
        ' False.
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_id = CType(.Item("Emp_id"), Integer)
            Me._Cols.Pregunta_id = CType(.Item("Pregunta_id"), Integer)
            Me._Cols.Descripcion = CType(.Item("Pregunta_Descripcion"), String)
            Me._Cols.Tipo = CType(.Item("Pregunta_Tipo"), Integer)
            Me._Cols.Activa = CType(.Item("Pregunta_Activa"), Boolean)
            Me._Cols.Fecha_Inicial = CType(.Item("Pregunta_Fecha_Inicial"), Date)
            Me._Cols.Fecha_Final = CType(.Item("Pregunta_Fecha_Final"), Date)
        End With
    End Sub

    ''' <summary>
    ''' The next id is the highest Pregunta_id of this company plus one, so ids repeat across
    ''' companies and a question is identified only by Emp_id together with Pregunta_id. For
    ''' example, with a maximum of 7 the new question gets 8. With no questions yet it returns 1; if
    ''' the query cannot be opened, it throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        '/ Clase que se utiliza para saber cual es el siguiente id correlativo debe de tomar el sistema al momento de guardar un registro

        Dim Consult As New TQuery(Me._Transaccion.Conexion)

        Consult.Selected(New TMax(New AccesoDatos.TField("A", "Pregunta_id"), "Maximo"))
        Consult.From(New TFrom("Preguntas", "A", True))
        Consult.Where(New AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_id))

        If Consult.Open Then
            ' MAX over no rows still yields one row holding NULL, which is why the emptiness check
            ' is made on the value and not on the row count.
            If IsDBNull(Consult.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CType(Consult.Data.Rows(0)("Maximo") + 1, Long)
            End If
        Else
            Throw New Exception(Consult.MSG_Error)
        End If

    End Function

    '/ Choice ////////////////////////////////////////////////////////////////////////////
    Private Function PreguntaXSucursal_Remove() As Boolean
        ' Deletes every branch link of the current question. Unlike the deletes in
        ' Salvar_Localizaciones and InsertSucursales, there is no join to Sucursal, so links of
        ' both CEDI kinds go. Remove calls it before deleting the question.
        Try
            Dim Upd As New TDelete(Me._Transaccion.Conexion)
            Upd.Table = "Preguntas_x_Sucursal"
            Upd.From(New TFrom("Preguntas_x_Sucursal", "A", True))

            Upd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Upd.Where(New TField("A", "Pregunta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pregunta_id))

            If Upd.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Upd.MSG_Error, "PreguntaXSucursal_Remove")
                Me._MsgError = Upd.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
