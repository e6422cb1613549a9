' Manages rows of table Inv_Posicion_X, each identified by company, branch, warehouse and position
' id, through the connection of the transaction inherited from TManagerTable. The Col record
' carries the key and values into Insert, Modify, Remove and ListKey, and ListKey fills it back
' from the database through Record_Load. Insert gets its position id from GetNext_Identity, which
' numbers positions separately for each company, branch and warehouse, so those three fields must
' be set on Col first. List and List_SinDefault load every position of one warehouse into the
' shared _Data and reset Col. Each operation returns False on failure and leaves the reason in
' _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos

Public Class TInvPosicionX
    Inherits TManagerTable
    ''' <summary>
    ''' Working record shared by all operations: the caller fills it before a write, Record_Load
    ''' overwrites it after a successful ListKey, and it is reinitialized by both list methods and
    ''' by a ListKey that finds no row.
    ''' </summary>
    Private _Cols As New TRegInvPosicionX

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegInvPosicionX
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegInvPosicionX)
            _Cols = value
        End Set
    End Property


#Region "Metodos Generador"
    ''' <summary>
    ''' Adds one position using the values in Col, except the id and the update date, which are
    ''' generated here. An exception, including the one GetNext_Identity throws when its query
    ''' fails, is caught and only copied into _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Tabla As New TInsert(Me._Transaccion.Conexion)

            ' Must run before the column values are bound, because the generated id is written
            ' back into Col and then inserted. For example, if the warehouse's highest position id
            ' is 7, the new row gets 8 and Col.Posicion_X_Id becomes 8.
            _Cols.Posicion_X_Id = Me.GetNext_Identity()

            With Tabla
                .Table = "Inv_Posicion_X"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                .Into("Posicion_X_Id", New TValue(_Cols.Posicion_X_Id))
                .Into("Posicion_X_Nombre", New TValue(_Cols.Posicion_X_Nombre))
                ' The update date always comes from the local clock, not from Col.
                .Into("Posicion_X_Fec_Actualizacion", New TValue(Now))
                .Into("Impresor_Id", New TValue(_Cols.Impresor_Id))

                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Insert")
                    Me._MsgError = Tabla.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites only the name, update date and printer of the row matching Col's full key. The four
    ''' key columns are used solely as the filter, so a key cannot be changed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Tabla As New TUpdate(Me._Transaccion.Conexion)

            With Tabla
                .Table = "Inv_Posicion_X"
                .SetValue("Posicion_X_Nombre", New TValue(_Cols.Posicion_X_Nombre))
                .SetValue("Posicion_X_Fec_Actualizacion", New TValue(Now))
                .SetValue("Impresor_Id", New TValue(_Cols.Impresor_Id))
                ' All four key columns are filtered so that only the one position is touched.
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("Posicion_X_Id"), , New TValue(_Cols.Posicion_X_Id))

                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Modify")
                    Me._MsgError = Tabla.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row whose four key values match Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Tabla As New TDelete(Me._Transaccion.Conexion)

            With Tabla
                .Table = "Inv_Posicion_X"
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("Posicion_X_Id"), , New TValue(_Cols.Posicion_X_Id))

                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Remove")
                    Me._MsgError = Tabla.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one position by its full key and, when found, replaces _Data with the result and
    ''' copies the row into Col. When no row matches, it sets Eof, stores "No hay datos" as the
    ''' message, reinitializes Col and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Tabla As New TQuery(Me._Transaccion.Conexion)

            With Tabla
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Posicion_X_Id"))
                .Selected(New TField("A", "Posicion_X_Nombre"))
                .Selected(New TField("A", "Impresor_Id"))

                .From(New TFrom("Inv_Posicion_X", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Posicion_X_Id"), , New TValue(_Cols.Posicion_X_Id))

                If .Open Then
                    If (.RowCount > 0) Then

                        Me._Eof = False

                        ' Clearing first makes the new result the first table, which is the one
                        ' Record_Load reads.
                        Me.Clear()
                        Me._Data.Tables.Add(Tabla.Data)
                        Record_Load()

                        Return True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "ListKey")
                    Me._MsgError = Tabla.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads all positions of the warehouse given by Param into _Data, with the id and name renamed
    ''' Id and Nombre. It returns True even when nothing matches; Eof then tells the caller the
    ''' result is empty. Col is reset rather than loaded, so no row is selected afterwards.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Tabla As New TQuery(Me._Transaccion.Conexion)

            With Tabla
                .Selected(New TField("A", "Posicion_X_Id", "Id"))
                .Selected(New TField("A", "Posicion_X_Nombre", "Nombre"))
                .Selected(New TField("A", "Impresor_Id"))
                .From(New TFrom("Inv_Posicion_X", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))
                .Where(New TField("A", "Bodega_Id"), , New TValue(Param.Bodega))
                If .Open Then

                    ' Eof is True exactly when the query returned zero rows.
                    Me._Eof = (.RowCount <= 0)

                    Me.Clear()
                    Me._Data.Tables.Add(Tabla.Data)
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "List")
                    Me._MsgError = Tabla.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as List and leaves _Data, Eof, _MsgError and Col in the same state; its
    ''' errors are also logged under the name "List".
    ''' </summary>
    Public Function List_SinDefault(Param As ParamFilter) As Boolean
        Try
            Dim Tabla As New TQuery(Me._Transaccion.Conexion)

            With Tabla
                .Selected(New TField("A", "Posicion_X_Id", "Id"))
                .Selected(New TField("A", "Posicion_X_Nombre", "Nombre"))
                .Selected(New TField("A", "Impresor_Id"))
                .From(New TFrom("Inv_Posicion_X", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))
                .Where(New TField("A", "Bodega_Id"), , New TValue(Param.Bodega))
                If .Open Then

                    Me._Eof = (.RowCount <= 0)

                    Me.Clear()
                    Me._Data.Tables.Add(Tabla.Data)
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "List")
                    Me._MsgError = Tabla.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into Col. It needs that row to have the
    ''' original column names, as ListKey's query provides, and it is only called after ListKey has
    ''' confirmed at least one row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()

        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = CInt(.Item("Emp_Id"))
            Me._Cols.Suc_Id = CInt(.Item("Suc_Id"))
            Me._Cols.Bodega_Id = CInt(.Item("Bodega_Id"))
            Me._Cols.Posicion_X_Id = CInt(.Item("Posicion_X_Id"))
            Me._Cols.Posicion_X_Nombre = CStr(.Item("Posicion_X_Nombre"))
            Me._Cols.Impresor_Id = CInt(.Item("Impresor_Id"))

        End With

    End Sub

    ''' <summary>
    ''' Computes the next position id as the highest existing id plus one, counted only within Col's
    ''' company, branch and warehouse.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Tabla As TSql = New TQuery(Me._Transaccion.Conexion)

        With CType(Tabla, TQuery)
            .Selected(New TMax(New TField("A", "Posicion_X_Id"), "Maximo"))
            .From(New TFrom("Inv_Posicion_X", "A", True))
            .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_Id))
            .Where(New TField("A", "Bodega_Id"), , New TValue(_Cols.Bodega_Id))

            If .Open Then
                ' MAX returns a null when the warehouse has no positions yet, so numbering starts
                ' at 1; otherwise, for example, a maximum of 4 yields 5.
                If IsDBNull(Tabla.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return Tabla.Data.Rows(0)("Maximo") + 1
                End If
            Else
                ' If the query cannot be opened, its error is thrown.
                Throw New Exception(Tabla.MSG_Error)
            End If
        End With

    End Function
#End Region

End Class
