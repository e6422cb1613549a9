' Maps rows of the Taller_Tecnico table to and from the single record held in _Cols, building
' insert, update, delete and select statements with the query builder classes on the connection of
' _Transaccion. Insert, Modify, Remove and ListKey work on the row identified by the Emp_Id and
' Tecnico_Id pair in _Cols, so callers fill those fields first. ListKey copies the found row back
' into _Cols through Record_Load, while List and List_Arbol leave a result table in _Data and
' reset _Cols. Each public query method catches its own errors, logs them through
' Metodos.Save_Msg, stores the text in _MsgError and returns False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TTallerTecnico : Inherits TManagerTable
    ''' <summary>
    ''' Current record: it supplies the keys and values for every statement and receives the row
    ''' loaded by Record_Load.
    ''' </summary>
    Private _Cols As New TRegTallerTecnico
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the record object itself, so assigning fields through Col changes what the next
    ''' Insert, Modify, Remove or ListKey uses.
    ''' </summary>
    Public Property Col As TRegTallerTecnico
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTallerTecnico)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim MSql As New TInsert(_Transaccion.Conexion)

            ' Any Tecnico_Id set by the caller is replaced with the next number within the same
            ' Emp_Id, and after a successful insert _Cols carries that new id; for example, if the
            ' company's ids are 1, 2 and 5, the new row gets 6.
            _Cols.Tecnico_Id = GetNext_Identity()
            MSql.Table = "Taller_Tecnico"
            MSql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            MSql.Into("Tecnico_Id", New TValue(_Cols.Tecnico_Id))
            MSql.Into("Taller_Id", New TValue(_Cols.Taller_Id))
            MSql.Into("Tecnico_Nombre", New TValue(_Cols.Nombre))
            MSql.Into("Tecnico_Estado", New TValue(_Cols.Estado))
            ' The stored timestamp comes from the local clock, not from _Cols.Fec_Actualizacion.
            MSql.Into("Tecnico_Fec_Actualizacion", New TValue(Now))


            If MSql.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, MSql.MSG_Error, "Insert")
                _MsgError = MSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' This also catches the exception GetNext_Identity raises when its maximum query
            ' cannot be opened, so Insert still just returns False.
            Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim MSql As New TUpdate(_Transaccion.Conexion)
            MSql.Table = "Taller_Tecnico"
            ' Emp_Id and Tecnico_Id are only used as filters below, so Modify can move a
            ' technician to another Taller_Id but cannot change its key.
            MSql.SetValue("Taller_Id", New TValue(_Cols.Taller_Id))
            MSql.SetValue("Tecnico_Nombre", New TValue(_Cols.Nombre))
            MSql.SetValue("Tecnico_Estado", New TValue(_Cols.Estado))
            MSql.SetValue("Tecnico_Fec_Actualizacion", New TValue(Now))
            MSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MSql.Where(New TField("Tecnico_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tecnico_Id))

            If MSql.Execute Then
                Return True
            Else
                ' Failures are logged under the name "Update", not "Modify".
                Metodos.Save_Msg(Me, MSql.MSG_Error, "Update")
                _MsgError = MSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim MSql As New TDelete(_Transaccion.Conexion)
            MSql.Table = "Taller_Tecnico"
            ' Both key conditions are required, so the delete targets one technician of one
            ' company.
            MSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MSql.Where(New TField("Tecnico_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tecnico_Id))

            If MSql.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, MSql.MSG_Error, "Remove")
                _MsgError = MSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim MSql As New TQuery(_Transaccion.Conexion)
            MSql.Selected(New TField("A", "Emp_Id"))
            MSql.Selected(New TField("A", "Tecnico_Id"))
            MSql.Selected(New TField("A", "Taller_Id"))
            MSql.Selected(New TField("A", "Tecnico_Nombre"))
            MSql.Selected(New TField("A", "Tecnico_Estado"))
            MSql.Selected(New TField("A", "Tecnico_Fec_Actualizacion"))
            MSql.From(New TFrom("Taller_Tecnico", "A", True))

            MSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MSql.Where(New TField("A", "Tecnico_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tecnico_Id))

            If MSql.Open Then
                ' ListKey returns False both when the query fails and when no row matches; only
                ' the no-match case sets _Eof, sets the "No hay datos" message and resets _Cols,
                ' while a failed open leaves _Eof as it was.
                If MSql.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0), so the new result has to be the first table in
                    ' _Data once Clear has run.
                    Clear()
                    _Data.Tables.Add(MSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, MSql.MSG_Error, "ListKey")
                _MsgError = MSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim MSql As New TQuery(_Transaccion.Conexion)
            ' Only id and name come back, aliased Id and Nombre, and _Cols is not filled from
            ' them.
            MSql.Selected(New TField("A", "Tecnico_Id", "Id"))
            MSql.Selected(New TField("A", "Tecnico_Nombre", "Nombre"))
            MSql.From(New TFrom("Taller_Tecnico", "A", True))
            ' The company comes from Param.Empresa, but the PorID filter below uses
            ' _Cols.Tecnico_Id; any other TipoFiltro lists every technician of the company.
            MSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.PorID Then
                MSql.Where(New TField("A", "Tecnico_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tecnico_Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.PorNombre Then
                MSql.Where(New TField("A", "Tecnico_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If MSql.Open Then
                ' An empty result still returns True, so callers tell "no matches" apart by
                ' checking _Eof.
                _Eof = MSql.RowCount <= 0
                Clear()
                _Data.Tables.Add(MSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, MSql.MSG_Error, "List")
                _MsgError = MSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins Empresa, Taller and Taller_Tecnico through field-to-field conditions with no company
    ''' filter, giving one row per technician across all companies with company and workshop names,
    ''' sorted by company, workshop and technician name. A workshop with no technicians yields no
    ''' row.
    ''' </summary>
    Public Function List_Arbol() As Boolean
        Try
            Dim MSql As New TQuery(_Transaccion.Conexion)
            MSql.Selected(New TField("A", "Emp_Id"))
            MSql.Selected(New TField("A", "Emp_Nombre", "Empresa"))
            MSql.Selected(New TField("B", "Taller_Id"))
            MSql.Selected(New TField("B", "Taller_Nombre", "Taller"))
            MSql.Selected(New TField("C", "Tecnico_Id"))
            MSql.Selected(New TField("C", "Tecnico_Nombre", "Tecnico"))

            MSql.From(New TFrom("Empresa", "A", True))
            MSql.From(New TFrom("Taller", "B", True))
            MSql.From(New TFrom("Taller_Tecnico", "C", True))

            MSql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MSql.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ' The workshop is matched on both Emp_Id and Taller_Id, so Taller_Id only identifies a
            ' workshop together with its company.
            MSql.Where(New TField("C", "Taller_Id"), OperadoresFiltros.Igual, New TField("B", "Taller_Id"))

            MSql.OrdenBy("A", "Emp_Nombre", TipoOrden.Ascendente)
            MSql.OrdenBy("B", "Taller_Nombre", TipoOrden.Ascendente)
            MSql.OrdenBy("C", "Tecnico_Nombre", TipoOrden.Ascendente)

            If MSql.Open Then
                _Eof = MSql.RowCount <= 0
                Clear()
                _Data.Tables.Add(MSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' Errors here are logged under "List", the same name List uses.
                Metodos.Save_Msg(Me, MSql.MSG_Error, "List")
                _MsgError = MSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the first row of the first table is read, and the conversions throw on a DBNull column;
    ''' ListKey calls this only after checking RowCount and inside its Try, so such an error becomes
    ''' a False result there.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Tecnico_Id = CLng(.Item("Tecnico_Id"))
            _Cols.Taller_Id = CInt(.Item("Taller_Id"))
            _Cols.Nombre = CStr(.Item("Tecnico_Nombre"))
            _Cols.Estado = CInt(.Item("Tecnico_Estado"))
            _Cols.Fec_Actualizacion = CDate(.Item("Tecnico_Fec_Actualizacion"))
        End With
    End Sub

    ''' <summary>
    ''' The maximum is taken per Emp_Id, so numbering starts again at 1 for each company.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim MSql As New TQuery(_Transaccion.Conexion)
        MSql.Selected(New TMax(New TField("A", "Tecnico_Id"), "Maximo"))
        MSql.From(New TFrom("Taller_Tecnico", "A", True))
        MSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If MSql.Open Then
            ' MAX over no rows gives DBNull, which is how a company's first technician gets id 1.
            If IsDBNull(MSql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' For example, a Maximo of 41 gives 42.
                Return CLng(MSql.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' If the query cannot be opened, its error is raised to the caller.
            Throw New Exception(MSql.MSG_Error)
        End If
    End Function


End Class
