' Maintains the rows of the Monedero_Plan_Categorias table, where each row links a company and
' monedero plan to a category with a percentage. Callers fill the key fields of Col and then call
' a method, which builds its SQL through the TInsert, TUpdate, TDelete and TQuery builders on the
' connection inherited from TManagerTable. ListKey and List load results into the inherited _Data
' set, while Lista returns typed records instead. The two Insertar methods run inside a
' transaction and, after changing rows, stamp one shared timestamp on the plan header, branches
' and detail through TMonederoPlan and TMonederoPlanSucursal. Failures are logged with
' Metodos.Save_Msg and copied to _MsgError instead of being thrown.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TMonederoPlanCategoria
    Inherits TManagerTable

    ''' <summary>
    ''' Shared record state for every method: callers must set Empresa_Id, Monedero_Id and, where a
    ''' method filters on them, Categoria_Id or Consecutivo before calling, because each query reads
    ''' its filter values from here.
    ''' </summary>
    Private _Cols As New TRegMonederoPlanCategoria

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter replaces the whole record instance, so later calls filter by the values of the
    ''' assigned object.
    ''' </summary>
    Public Property Col() As TRegMonederoPlanCategoria
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegMonederoPlanCategoria)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes every column of _Cols, including the four subcategory levels, and stamps the update
    ''' date with the application clock through Now; Consecutivo is not supplied here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim objInsert As New TInsert(Me._Transaccion.Conexion)

            objInsert.Table = "Monedero_Plan_Categorias"
            objInsert.Into("Emp_Id", _Cols.Empresa_Id)
            objInsert.Into("Monedero_Id", _Cols.Monedero_Id)
            objInsert.Into("Categoria_Id", _Cols.Categoria_Id)
            objInsert.Into("SubCategoria_Id", _Cols.SubCategoria_Id)
            objInsert.Into("SubCategoria2_Id", _Cols.SubCategoria2_Id)
            objInsert.Into("SubCategoria3_Id", _Cols.SubCategoria3_Id)
            objInsert.Into("SubCategoria4_Id", _Cols.SubCategoria4_Id)
            objInsert.Into("Monedero_Porcentaje", _Cols.Porcentaje)
            objInsert.Into("Monedero_Fec_Actualizacion", Now)

            ' A builder failure returns False with the builder's message in _MsgError; only a
            ' thrown exception reaches the Catch, and both paths leave the caller to read
            ' _MsgError.
            If objInsert.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, objInsert.MSG_Error, "Insert")
                _MsgError = objInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Changes only the percentage and update date of one row, identified by company, monedero and
    ''' Consecutivo, so Consecutivo must be loaded first, for example from a record returned by
    ''' Lista.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Obj As New TUpdate(Me._Transaccion.Conexion)
            With Obj
                .Table = "Monedero_Plan_Categorias"
                .SetValue("Monedero_Porcentaje", _Cols.Porcentaje)
                ' The date is passed as a TField expression instead of a value, unlike Insert
                ' which sends Now.
                .SetValue("Monedero_Fec_Actualizacion", New TField("GetDate()"))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, _Cols.Empresa_Id)
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, _Cols.Monedero_Id)
                .Where(New TField("Consecutivo"), OperadoresFiltros.Igual, _Cols.Consecutivo)

            End With

            If Obj.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Obj.MSG_Error, "Modify")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row matching company, monedero and Consecutivo; if Consecutivo is left at
    ''' its initial value, the filter only matches a row carrying that value.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Obj As New TDelete(Me._Transaccion.Conexion)
            With Obj
                .Table = "Monedero_Plan_Categorias"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, Me._Cols.Empresa_Id)
                .Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, Me._Cols.Monedero_Id)
                .Where(New TField("Consecutivo"), OperadoresFiltros.Igual, Me._Cols.Consecutivo)
            End With

            If Obj.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Obj.MSG_Error, "Remove")
                _MsgError = Obj.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up rows by company, monedero and category. On a hit it replaces _Data with the result
    ''' and calls Record_Load. On zero rows it sets Eof, reports "No hay datos", resets _Cols and
    ''' returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Obj As New TQuery(Me._Transaccion.Conexion)

            Obj.Selected(New TField("A", "Emp_Id"))
            Obj.Selected(New TField("A", "Monedero_Id"))
            Obj.Selected(New TField("A", "Categoria_Id"))

            Obj.Selected(New TField("A", "Categoria_Id"))
            Obj.Selected(New TField("A", "SubCategoria_Id"))
            Obj.Selected(New TField("A", "SubCategoria2_Id"))
            Obj.Selected(New TField("A", "SubCategoria3_Id"))
            Obj.Selected(New TField("A", "SubCategoria4_Id"))
            Obj.Selected(New TField("A", "Monedero_Porcentaje"))

            Obj.From(New TFrom("Monedero_Plan_Categorias", "A", True))

            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, _Cols.Empresa_Id)
            Obj.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, _Cols.Monedero_Id)
            Obj.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, _Cols.Categoria_Id)

            If Obj.Open Then
                If Obj.RowCount > 0 Then
                    Me._Eof = False
                    ' Clear runs before the table is added so that the result becomes table 0,
                    ' which Record_Load reads.
                    Clear()
                    _Data.Tables.Add(Obj.Data)
                    Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, Obj.MSG_Error, "ListKey")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same three-field filter as ListKey but returns True even when nothing matches,
    ''' signalling an empty result only through Eof.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Obj As New TQuery(Me._Transaccion.Conexion)
            Obj.Selected(New TField("A", "Emp_Id"))
            Obj.Selected(New TField("A", "Monedero_Id"))
            Obj.Selected(New TField("A", "Categoria_Id"))

            Obj.Selected(New TField("A", "SubCategoria_Id"))
            Obj.Selected(New TField("A", "SubCategoria2_Id"))
            Obj.Selected(New TField("A", "SubCategoria3_Id"))
            Obj.Selected(New TField("A", "SubCategoria4_Id"))
            Obj.Selected(New TField("A", "Monedero_Porcentaje"))


            Obj.From(New TFrom("Monedero_Plan_Categorias", "A", True))

            Obj.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, _Cols.Empresa_Id)

            Obj.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, _Cols.Monedero_Id)
            Obj.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, _Cols.Categoria_Id)

            If Obj.Open Then
                Me._Eof = Obj.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Obj.Data)
                _MsgError = ""
                ' _Cols is reset after the query ran, so the key fields must be set again before
                ' the next call that filters on them.
                _Cols.Initialize()

                Return True
            Else
                Metodos.Save_Msg(Me, Obj.MSG_Error, "List")
                _MsgError = Obj.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns typed records for every category of one company and monedero, without touching
    ''' _Data. It returns an empty list when no row matches, and Nothing when the query fails or
    ''' throws, so callers must tell those two cases apart.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegMonederoPlanCategoria)
        Try

            Dim Obj As New TQuery(Me._Transaccion.Conexion)
            Dim Regs As New List(Of TRegMonederoPlanCategoria)

            Obj.Selected(New TField("A", "Emp_Id"))
            Obj.Selected(New TField("A", "Monedero_Id"))
            Obj.Selected(New TField("A", "Categoria_Id"))

            Obj.Selected(New TField("A", "SubCategoria_Id"))
            Obj.Selected(New TField("A", "SubCategoria2_Id"))
            Obj.Selected(New TField("A", "SubCategoria3_Id"))
            Obj.Selected(New TField("A", "SubCategoria4_Id"))
            Obj.Selected(New TField("A", "Monedero_Porcentaje"))
            ' Consecutivo is selected only here, which lets the returned records feed Modify and
            ' Remove.
            Obj.Selected(New TField("A", "Consecutivo"))

            Obj.From(New TFrom("Monedero_Plan_Categorias", "A", True))

            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, _Cols.Empresa_Id)
            Obj.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, _Cols.Monedero_Id)

            If Obj.Open Then
                If Obj.RowCount > 0 Then

                    ' Each DataRow becomes a new record whose property types come from late-bound
                    ' conversion of the column values.
                    Regs = (From A In Obj.Data.Rows
                            Select New TRegMonederoPlanCategoria With {
                                .Empresa_Id = A("Emp_ID"),
                                .Monedero_Id = A("Monedero_Id"),
                                .Categoria_Id = A("Categoria_Id"),
                                .SubCategoria_Id = A("SubCategoria_Id"),
                                .SubCategoria2_Id = A("SubCategoria2_Id"),
                                .SubCategoria3_Id = A("SubCategoria3_Id"),
                                .SubCategoria4_Id = A("SubCategoria4_Id"),
                                .Porcentaje = A("Monedero_Porcentaje"),
                                .Consecutivo = A("Consecutivo")
                            }).ToList
                End If
            Else
                Regs = Nothing
            End If

            Lista = Regs
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole category set of one company and monedero in one transaction: it deletes
    ''' all existing rows, inserts one row per item, then updates the header, branch and detail
    ''' dates. An empty list leaves the plan with no category rows but still updates the dates. A
    ''' Nothing list throws inside the Try and is rolled back.
    ''' </summary>
    Public Function InsertarCategoriasMonedero(pDatos As List(Of TRegMonederoPlanCategoria)) As Boolean
        Try
            ' One timestamp is captured once so every inserted row and every header update carries
            ' the same value.
            Dim Fec = Now
            Dim objPlan As New TMonederoPlan(_Transaccion.Conexion)
            Dim objSucursal As New TMonederoPlanSucursal(_Transaccion.Conexion)

            Me._Transaccion.BeginTransaction()

            Dim objDelete As New TDelete(Me._Transaccion.Conexion)
            Dim objInsert As New TInsert(Me._Transaccion.Conexion)

            ' Only company and monedero filter the delete, so categories missing from pDatos are
            ' dropped.
            objDelete.Clear()

            'Borra detalle anterior
            objDelete.Table = "Monedero_Plan_Categorias"
            objDelete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, _Cols.Empresa_Id)
            objDelete.Where(New TField("Monedero_id"), OperadoresFiltros.Igual, _Cols.Monedero_Id)


            If (objDelete.Execute = False) Then Throw New Exception("Error al borrar Planes Monederos por Categorias de Articulos")

            ' Only Categoria_Id and Porcentaje are read from each item; company and monedero
            ' always come from _Cols, so items from another plan are stored under the current one.
            For Each item In pDatos

                objInsert.Clear()
                objInsert.Table = "Monedero_Plan_Categorias"
                objInsert.Into("Emp_id", _Cols.Empresa_Id)
                objInsert.Into("Monedero_id", _Cols.Monedero_Id)
                objInsert.Into("Categoria_Id", item.Categoria_Id)
                objInsert.Into("Monedero_Porcentaje", item.Porcentaje)
                objInsert.Into("Monedero_Fec_Actualizacion", Fec)

                If (objInsert.Execute = False) Then Throw New Exception(objInsert.MSG_Error)
            Next

            'Modifica la fecha de actualizacion de la cabecera
            If objPlan.Modificar_Fecha_Monedero(Fec) = False Then Throw New Exception(Me._MsgError)
            If objSucursal.Modificar_Sucursal_Monedero(Fec) = False Then Throw New Exception(Me._MsgError)

            If objPlan.Modificar_Detalle_Monedero(Fec) = False Then Throw New Exception(Me._MsgError)

            ' Commit is reached only when the delete, every insert and the three date updates all
            ' succeeded; any throw jumps to RollBack.
            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates a single category row and then refreshes the plan dates, all in one
    ''' transaction. For example, if category A01 already exists at 5 and pDatos carries A01 at 10,
    ''' the existing row's percentage is changed to 10 and no new row is added.
    ''' </summary>
    Public Function InsertarCategoriaMonedero(pDatos As TRegMonederoPlanCategoria) As Boolean
        Try
            ' The transaction is opened before YaFueAgregado runs, so the existence check is
            ' issued on the same connection as the writes.
            Me._Transaccion.BeginTransaction()
            Dim Fec = Now
            Dim objPlan As New TMonederoPlan(_Transaccion.Conexion)
            Dim objSucursal As New TMonederoPlanSucursal(_Transaccion.Conexion)

            Dim objInsert As New TInsert(Me._Transaccion.Conexion)
            Dim objUpdate As New TUpdate(Me._Transaccion.Conexion)

            ' An exception raised by YaFueAgregado is caught by this method's Catch, which rolls
            ' the transaction back and returns False.
            If (YaFueAgregado(_Cols.Empresa_Id, _Cols.Monedero_Id, pDatos.Categoria_Id) = False) Then

                objInsert.Clear()
                objInsert.Table = "Monedero_Plan_Categorias"
                objInsert.Into("Emp_id", _Cols.Empresa_Id)
                objInsert.Into("Monedero_id", _Cols.Monedero_Id)
                objInsert.Into("Categoria_Id", pDatos.Categoria_Id)
                objInsert.Into("Monedero_Porcentaje", pDatos.Porcentaje)
                objInsert.Into("Monedero_Fec_Actualizacion", Fec)

                If (objInsert.Execute = False) Then Throw New Exception(objInsert.MSG_Error)

            Else

                'Si ha sido actualizada, modifica
                objUpdate.Clear()

                objUpdate.Table = "Monedero_Plan_Categorias"
                objUpdate.SetValue("Monedero_Porcentaje", pDatos.Porcentaje)

                objUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, _Cols.Empresa_Id)
                objUpdate.Where(New TField("Monedero_id"), OperadoresFiltros.Igual, _Cols.Monedero_Id)
                objUpdate.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, pDatos.Categoria_Id)

                If (objUpdate.Execute = False) Then Throw New Exception(objUpdate.MSG_Error)

            End If

            If objPlan.Modificar_Fecha_Monedero(Fec) = False Then Throw New Exception(Me._MsgError)
            If objSucursal.Modificar_Sucursal_Monedero(Fec) = False Then Throw New Exception(Me._MsgError)
            If objPlan.Modificar_Detalle_Monedero(Fec) = False Then Throw New Exception(Me._MsgError)

            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False when no row matches. When the query fails or throws, the failure is logged
    ''' and an exception is thrown to the caller.
    ''' </summary>
    Private Function YaFueAgregado(pEmpId As Integer, pMonederoId As Integer, pCategoriaId As String) As Boolean
        Try
            Dim Obj As New TQuery(Me._Transaccion.Conexion)

            Obj.Selected(New TField("A", "Categoria_Id"))

            Obj.From(New TFrom("Monedero_Plan_Categorias", "A", True))
            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, pEmpId)
            Obj.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, pMonederoId)
            Obj.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, pCategoriaId)

            If Obj.Open Then
                Return Obj.RowCount > 0
            Else
                Metodos.Save_Msg(Me, Obj.MSG_Error, "YaFueAgregado")
                Throw New Exception(Obj.MSG_Error)
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' Rethrowing with a bare Throw keeps the original stack trace for the caller's Catch.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' ListKey calls this only after RowCount &gt; 0 and after adding the result as table 0, so
    ''' Rows(0) exists when it runs.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)

        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
