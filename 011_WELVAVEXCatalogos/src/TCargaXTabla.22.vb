Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TCargaXTabla

    ''' <summary>
    ''' The load tables configured in CX_Tabla for Col.BD_Id in Tabla_Orden order; TParam.Id keeps
    ''' the one of Param.Id. An empty list when none, Nothing on error.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegCXTabla)
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "BD_id"))
            Q.Selected(New TField("A", "Tabla_id"))
            Q.Selected(New TField("A", "Tabla_Orden"))
            Q.Selected(New TField("A", "Tabla_Nombre"))
            Q.Selected(New TField("A", "Tabla_Descripcion"))
            Q.Selected(New TField("A", "Tabla_Hoja_XLS"))
            Q.Selected(New TField("A", "Tabla_Cargar"))
            Q.Selected(New TField("A", "Tabla_Conjunto"))
            Q.Selected(New TField("A", "Tabla_Inactiva_Identity"))
            Q.Selected(New TField("A", "Tabla_Llave"))
            Q.Selected(New TField("A", "Tabla_Titulo"))
            Q.From(New TFrom("CX_Tabla", "A", True))
            Q.Where(New TField("A", "BD_id"), OperadoresFiltros.Igual, New TValue(_Cols.BD_Id))
            If Param IsNot Nothing AndAlso Param.TipoFiltro = TParam.Id Then
                Q.Where(New TField("A", "Tabla_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Q.OrdenBy(New TField("A", "Tabla_Orden"), TipoOrden.Ascendente)
            If Not Q.Open Then Throw New Exception(Q.MSG_Error)
            Dim Resultado As New List(Of TRegCXTabla)
            For Each Fila As DataRow In Q.Data.Rows
                Dim Reg As New TRegCXTabla
                Reg.Initialize()
                Reg.BD_Id = CInt(Fila("BD_id"))
                Reg.Tabla_Id = CInt(Fila("Tabla_id"))
                Reg.Orden = IIf(IsDBNull(Fila("Tabla_Orden")), 0, Fila("Tabla_Orden"))
                Reg.Nombre = IIf(IsDBNull(Fila("Tabla_Nombre")), "", Fila("Tabla_Nombre"))
                Reg.Descripcion = IIf(IsDBNull(Fila("Tabla_Descripcion")), "", Fila("Tabla_Descripcion"))
                Reg.Nombre_Hoja_XLS = IIf(IsDBNull(Fila("Tabla_Hoja_XLS")), "", Fila("Tabla_Hoja_XLS"))
                Reg.Cargar = IIf(IsDBNull(Fila("Tabla_Cargar")), False, Fila("Tabla_Cargar"))
                Reg.Conjunto = IIf(IsDBNull(Fila("Tabla_Conjunto")), 0, Fila("Tabla_Conjunto"))
                Reg.Inactiva_Identity = IIf(IsDBNull(Fila("Tabla_Inactiva_Identity")), False, Fila("Tabla_Inactiva_Identity"))
                Reg.Tabla_Llave = IIf(IsDBNull(Fila("Tabla_Llave")), "", Fila("Tabla_Llave"))
                Reg.Tabla_Titulo = IIf(IsDBNull(Fila("Tabla_Titulo")), "", Fila("Tabla_Titulo"))
                Resultado.Add(Reg)
            Next
            Return Resultado
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads into Data the dependent tables (name and key) configured in CX_Tabla_Dependencia for
    ''' Col.BD_Id and Col.Tabla_Id. True with Eof set when there are none.
    ''' </summary>
    Public Function List_Dependencia() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Tabla_Dep_Nombre"))
            Q.Selected(New TField("A", "Tabla_Dep_LLave"))
            Q.From(New TFrom("CX_Tabla_Dependencia", "A", True))
            Q.Where(New TField("A", "BD_id"), OperadoresFiltros.Igual, New TValue(_Cols.BD_Id))
            Q.Where(New TField("A", "Tabla_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tabla_Id))
            If Q.Open Then
                _Eof = Q.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Q.MSG_Error, "List_Dependencia")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Whether the load table has a configured column named pColumn_Nombre, in any casing.
    ''' </summary>
    Public Function ConsultaTablaTieneColumna(ByVal pBD_Id As Int32, ByVal pTabla_Id As Int32, ByVal pColumn_Nombre As String) As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            With query
                .Selected(New TField("A", "Columna_Nombre_Tabla"))
                .From(New TFrom("CX_Tabla_Columna", "A", True))
                .Where(New TField("A", "BD_id"), OperadoresFiltros.Igual, New TValue(pBD_Id))
                .Where(New TField("A", "Tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla_Id))
                .Where(New TField("Lower(A.Columna_Nombre_Tabla)"), OperadoresFiltros.Igual, New TValue(pColumn_Nombre.ToLower()))
                If .Open Then
                    Return .RowCount > 0
                End If
            End With
            Return False
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads pDt into the table pTabla describes (its BD_Id and Tabla_Id) through
    ''' Carga_Masiva_BulkCopy, inserting new rows and updating existing ones, with pUsuarioId as
    ''' Usuario_Id when the table has that column and the sheet does not. "" on success, else the
    ''' errors, which GenereDsError gives back afterwards.
    ''' </summary>
    Public Function Carga_Masiva_Dinamica_BulkCopy(ByVal pDt As DataTable, ByVal pTabla As TRegCXTabla, ByVal pUsuarioId As Integer) As String
        Try
            If Not pDt.Columns.Contains("Usuario_Id") AndAlso ConsultaTablaTieneColumnaUsuarioId(pTabla.BD_Id, pTabla.Tabla_Id) Then
                pDt.Columns.Add("Usuario_Id", GetType(String)).DefaultValue = pUsuarioId.ToString
                For Each Fila As DataRow In pDt.Rows
                    Fila("Usuario_Id") = pUsuarioId.ToString
                Next
            End If
            Dim Columnas As String() = (From C As DataColumn In pDt.Columns Select C.ColumnName).ToArray
            _MsgError = Carga_Masiva_BulkCopy(pDt, 1, pTabla.BD_Id, pTabla.Tabla_Id, Columnas)
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' The errors of the last load as a DataSet "Errores" with one MensajeError row; no row when the
    ''' load succeeded.
    ''' </summary>
    Public Function GenereDsError() As DataSet
        Dim ds As New DataSet("Errores")
        ds.Tables.Add("Errores")
        ds.Tables(0).Columns.Add("MensajeError")
        If Not String.IsNullOrEmpty(_MsgError) Then
            ds.Tables(0).Rows.Add(_MsgError)
        End If
        Return ds
    End Function

End Class
