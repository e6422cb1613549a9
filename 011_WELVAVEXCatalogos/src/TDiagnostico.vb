' Keeps one row of the Diagnostico table, keyed by company id and diagnostico id, in the Col
' record and turns it into insert, update, delete and select statements built on the current
' transaction's connection. Insert, Modify, Remove, ListKey and List report success as a Boolean;
' on failure they pass the message to Save_Msg, keep it in _MsgError and return False instead of
' throwing. ListKey loads one row into _Data and copies it into Col through Record_Load, List
' loads rows into _Data and resets Col, and Lista returns a separate list of id/name records.
' Callers set Col's key fields before calling Modify, Remove, ListKey or List.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TDiagnostico
    Inherits TManagerTable

    ''' <summary>
    ''' Current record; its Emp_Id and Diagnostico_Id form the WHERE key for Modify, Remove, ListKey
    ''' and List, and Record_Load overwrites it with the row read.
    ''' </summary>
    Private _Cols As New TRegDiagnostico

    Public Sub New(ByVal pConexion As Acceso_Generico)

        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Shadows hides the base class member of the same name, so code holding this object as a
    ''' TManagerTable reaches the base member, not this record.
    ''' </summary>
    Public Shadows Property Col() As TRegDiagnostico
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegDiagnostico)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean

        Try

            Dim Sql As New TInsert(Me._Transaccion.Conexion)
            Sql.Table = "Diagnostico"

            Sql.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
            Sql.Into("Diagnostico_Id", New TValue(Me._Cols.Diagnostico_Id))
            Sql.Into("Diagnostico_Nombre", New TValue(Me._Cols.Diagnostico_Nombre))
            ' The timestamp is passed as a TField, the same type used for column names, rather
            ' than a TValue, so the record's own Diagnostico_Fec_Actualizacion is never written on
            ' insert.
            Sql.Into("Diagnostico_Fec_Actualizacion", New TField("GetDate()"))

            If Sql.Execute Then

                Return True

            Else

                ' The builder's error text is both handed to Save_Msg and kept in _MsgError so the
                ' caller can read it after the False return.
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                Me._MsgError = Sql.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False

        End Try

    End Function

    Public Overrides Function Modify() As Boolean

        Try

            Dim Sql As New TUpdate(Me._Transaccion.Conexion)
            Sql.Table = "Diagnostico"

            ' Only the name and timestamp are set; both ids appear only in the WHERE clause, so
            ' this method cannot change a record's key.
            Sql.SetValue("Diagnostico_Nombre", New TValue(Me._Cols.Diagnostico_Nombre))
            Sql.SetValue("Diagnostico_Fec_Actualizacion", New TField("GetDate()"))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("Diagnostico_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Diagnostico_Id))

            If Sql.Execute Then

                Return True

            Else

                ' The tag passed here is "Update", not the method name Modify.
                Save_Msg(Me, Sql.MSG_Error, "Update")
                Me._MsgError = Sql.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False

        End Try

    End Function

    Public Overrides Function Remove() As Boolean

        Try

            Dim Sql As New TDelete(Me._Transaccion.Conexion)
            Sql.Table = "Diagnostico"

            ' Both conditions are needed: filtering on Diagnostico_Id alone would delete the same
            ' id under every company.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("Diagnostico_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Diagnostico_Id))

            If Sql.Execute Then

                Return True

            Else

                Save_Msg(Me, Sql.MSG_Error, "Remove")
                Me._MsgError = Sql.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False

        End Try

    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            'Seleccion de Items
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Diagnostico_Id"))
            Sql.Selected(New TField("A", "Diagnostico_Nombre"))
            Sql.Selected(New TField("A", "Diagnostico_Fec_Actualizacion"))
            'Tabla Aliada
            Sql.From(New TFrom("Diagnostico", "A", True))
            'Condicionales de Busqueda
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("A", "Diagnostico_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Diagnostico_Id))


            If Sql.Open Then
                ' With zero rows the method returns False with "No hay datos" and resets Col, but
                ' does not call Save_Msg, since an empty result is not treated as a failure.
                If Not Sql.RowCount <= 0 Then
                    ' Clear runs before the new table is added so that Tables(0), which
                    ' Record_Load reads, is this query's result.
                    Me._Eof = False

                    'Limpiando
                    Clear()

                    'Agregamos la nueva tabla
                    Me._Data.Tables.Add(Sql.Data)
                    'Pasamos los datos a las variables de la clase
                    Record_Load()

                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False

            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on Col's key fields exactly like ListKey, but reports an empty result through Eof
    ''' instead of the return value.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            'Seleccion de Items
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Diagnostico_Id"))
            Sql.Selected(New TField("A", "Diagnostico_Nombre"))
            Sql.Selected(New TField("A", "Diagnostico_Fec_Actualizacion"))
            'Tabla Aliada
            Sql.From(New TFrom("Diagnostico", "A", True))
            'Condicionales de Busqueda
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("A", "Diagnostico_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Diagnostico_Id))

            If Sql.Open Then

                ' For example, RowCount 0 sets Eof to True while the method still returns True,
                ' because the query itself succeeded.
                Me._Eof = (Sql.RowCount <= 0)
                'Limpiando
                Clear()

                'Agregamos la nueva tabla
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                ' Col is reset after the query, so the key values used for filtering do not
                ' survive the call.
                Me._Cols.Initialize()
                Return True

            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                Me._MsgError = Sql.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Always filters by Param.Empresa; TipoFiltro adds an id or name condition, and any other
    ''' value returns every diagnostico of that company, sorted by name. Returns an empty list when
    ''' nothing matches and Nothing when the query fails.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegDiagnostico)
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Dim L As New List(Of TRegDiagnostico)

            'Seleccion de Items
            Sql.Selected(New TField("A", "Diagnostico_Id", "Id"))
            Sql.Selected(New TField("A", "Diagnostico_Nombre", "Nombre"))
            'Tabla Aliada
            Sql.From(New TFrom("Diagnostico", "A", True))

            'Condicionales de Busqueda
            Sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.PorId Then
                Sql.Where(New TField("A", "Diagnostico_Id"), OperadoresFiltros.Igual, New TValue(Param.Id)) 'Id
            ElseIf Param.TipoFiltro = TParam.PorNombre Then
                Sql.Where(New TField("A", "Diagnostico_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre)) 'Nombre
            End If

            Sql.OrdenBy(New TField("A", "Diagnostico_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' Rows are read through the aliases Id and Nombre; a DBNull in either makes
                    ' CStr throw, which is caught below and yields Nothing.
                    L = (From A In Sql.Data.Rows
                        Select New TRegDiagnostico() With {
                            .Diagnostico_Id = CStr(A("Id")),
                            .Diagnostico_Nombre = CStr(A("Nombre"))}).ToList()

                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "Lista")
                Me._MsgError = Sql.MSG_Error
                L = Nothing
            End If

            Return L

        Catch ex As Exception
            ' This path logs ex.Source rather than the method name used elsewhere.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        'Pasando los datos a los controles

        Me._Cols.Initialize()
        ' Reads only the first row of the first table, so it needs at least one row; ListKey
        ' checks RowCount before calling it.
        With Me._Data.Tables(0).Rows(0)

            Me._Cols.Emp_Id = CInt(.Item("Emp_Id"))
            Me._Cols.Diagnostico_Id = CStr(.Item("Diagnostico_Id"))
            Me._Cols.Diagnostico_Nombre = CStr(.Item("Diagnostico_Nombre"))
            Me._Cols.Diagnostico_Fec_Actualizacion = CDate(.Item("Diagnostico_Fec_Actualizacion"))

        End With

    End Sub

    ''' <summary>
    ''' Returns the constant 1 regardless of table contents; Insert takes Diagnostico_Id from Col
    ''' instead of calling this.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
