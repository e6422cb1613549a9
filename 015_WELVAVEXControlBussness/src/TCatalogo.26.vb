' Exposes warehouse catalogue operations as entry points: article placement per warehouse, and the
' three-level X, Y and Z position nodes. Each method first calls ValidarConexion, then builds a
' table object on the shared _Transaccion connection, runs one or two of its operations, and
' closes that connection in Finally. List reads return the table object's DataSet, or one built by
' GenereDSError carrying the message. Most writes return a String that stays empty on success and
' otherwise holds the error text. Only the position deletions use a transaction: they remove the
' node, then update the article-per-warehouse node data, and commit only if both succeed.
Option Strict On

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Partial Public Class TCatalogo : Inherits TControlBusiness

#Region "Articulos X Bodega"

#Region "Articulo x Bodega"

    ''' <summary>
    ''' Delegates the filtered position listing to TArticuloXBodega. On success the caller gets the
    ''' table object's Data; on a false result, an invalid connection or an exception, it gets a
    ''' DataSet from GenereDSError holding the message.
    ''' </summary>
    Public Function List_Posicion_Articulo_Filtro(pConexion As String, pParam As ParamFilter) As DataSet
        Dim dss As DataSet = Nothing
        Try
        If ValidarConexion(pConexion) Then
            Dim _Table As New TArticuloXBodega(_Transaccion.Conexion)
            If _Table.List_Posicion_Articulo_Filtro(pParam) Then
                dss = _Table.Data
            Else
                dss = GenereDSError(_Table.MSG_Error)
            End If
        Else
            dss = GenereDSError("Conexion invalid!")
        End If
        Catch ex As Exception
            dss = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including the invalid-connection branch and caught exceptions,
            ' so the shared connection is closed after each call.
            _Transaccion.Conexion.Close()
        End Try
        Return dss
    End Function
    ''' <summary>
    ''' Same flow as the filtered listing, but calls the overflow listing on TArticuloXBodega and
    ''' returns its Data or an error DataSet.
    ''' </summary>
    Public Function List_Posicion_Articulo_OverFlow(pConexion As String, pParam As ParamFilter) As DataSet
        Dim dss As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloXBodega(_Transaccion.Conexion)
                If _Table.List_Posicion_Articulo_OverFlow(pParam) Then
                    dss = _Table.Data
                Else
                    dss = GenereDSError(_Table.MSG_Error)
                End If
            Else
                dss = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            dss = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return dss
    End Function
    ''' <summary>
    ''' Looks up an article's position through TArticuloXBodega, with the same success or error
    ''' DataSet result as the listings above.
    ''' </summary>
    Public Function Busca_Posicion_Articulo(pConexion As String, pParam As ParamFilter) As DataSet
        Dim dss As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloXBodega(_Transaccion.Conexion)
                If _Table.Busca_Posicion_Articulo(pParam) Then
                    dss = _Table.Data
                Else
                    dss = GenereDSError(_Table.MSG_Error)
                End If
            Else
                dss = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            dss = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return dss
    End Function

    ''' <summary>
    ''' Passes the XML payload unchanged to TArticuloXBodega. An empty return means the assignment
    ''' succeeded; any other text is the table object's error, the invalid-connection message or an
    ''' exception message.
    ''' </summary>
    Public Function Asigna_Posicion_Articulo(pConexion As String, pXML As String) As String
        Dim resp As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloXBodega(_Transaccion.Conexion)
                If Not _Table.Asigna_Posicion_Articulo(pXML) Then
                    resp = _Table.MSG_Error
                End If
            Else
                ' The accented spelling here differs from the 'Conexion invalid!' text the listing
                ' methods return, so a caller matching on message text must accept both forms.
                resp = "Conexión inválida!"
            End If
        Catch ex As Exception
            resp = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Removes an assigned article position through Quitar_Articulo_Asignado, using the same
    ''' empty-string-on-success result as the assignment.
    ''' </summary>
    Public Function AXB_Quitar_Posicion_Articulo_Asignado(pConexion As String, pParam As ParamFilter) As String
        Dim resp As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloXBodega(_Transaccion.Conexion)
                If Not _Table.Quitar_Articulo_Asignado(pParam) Then
                    resp = _Table.MSG_Error
                End If
            Else
                resp = "Conexión inválida!"
            End If
        Catch ex As Exception
            resp = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resp
    End Function


    ''' <summary>
    ''' Overflow counterpart of the removal above: it calls Quitar_Articulo_OverFlow and returns an
    ''' empty string on success or the error text.
    ''' </summary>
    Public Function AXB_Quitar_Posicion_Articulo_Overflow(pConexion As String, pParam As ParamFilter) As String
        Dim resp As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloXBodega(_Transaccion.Conexion)
                If Not _Table.Quitar_Articulo_OverFlow(pParam) Then
                    resp = _Table.MSG_Error
                End If
            Else
                resp = "Conexión inválida!"
            End If
        Catch ex As Exception
            resp = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Returns the quantity TArticuloXBodega computes for the XML payload. Only a Double travels
    ''' back, so no error text reaches the caller.
    ''' </summary>
    Public Function Asigna_Posicion_Articulo_Cantidad(pConexion As String, pXML As String) As Double
        Dim cantidad As Double = 0
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloXBodega(_Transaccion.Conexion)
                cantidad = _Table.Asigna_Posicion_Articulo_Cantidad(pXML)
            Else
                cantidad = CDbl("Conexión inválida!")
            End If
        Catch ex As Exception
            ' Any exception leaves the result at 0. That includes the conversion of the
            ' non-numeric message with CDbl in the invalid-connection branch, so the caller
            ' receives 0 whenever the connection is invalid or any step throws.
            cantidad = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return cantidad
    End Function
    ''' <summary>
    ''' Lists articles to place in a warehouse via Consulta_Articulo_Ubicar_Bodega. Its
    ''' invalid-connection text has no trailing exclamation mark, unlike the other methods.
    ''' </summary>
    Public Function AXB_Consulta_Articulo_Ubicar_Bodega(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TArticuloXBodega(_Transaccion.Conexion)
                If _Table.Consulta_Articulo_Ubicar_Bodega(pParam) Then
                    ds = _Table.Data
                Else
                    ds = GenereDSError(_Table.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message())
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function
#End Region

#Region "Posicion X (Nodo)"

    ''' <summary>
    ''' Copies the caller's record into the table object's Col and inserts it. No transaction is
    ''' opened, so the insert stands on its own.
    ''' </summary>
    Public Function Posicion_X_Insert(pConexion As String, pDatos As TRegInvPosicionX) As String
        Dim retorno As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionX(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert() Then
                    retorno = _Table.MSG_Error
                End If
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Modifies the X node and then updates the article-per-warehouse node data without a
    ''' transaction, so one step can persist while the other fails.
    ''' </summary>
    Public Function Posicion_X_Update(pConexion As String, pDatos As TRegInvPosicionX, pDatosAxB As TRegArticuloXBodega) As String
        Dim retorno As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionX(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify() Then
                    retorno = "//Error en Posicion X:" & _Table.MSG_Error
                End If
                ' The AxB update runs even when Modify failed, because the first failure only sets
                ' the message and does not stop the method.
                Dim _TableAxB As New TArticuloXBodega(_Transaccion.Conexion)
                _TableAxB.Col = pDatosAxB
                If Not _TableAxB.Actualiza_Posicion_Articulo_Nodo() Then
                    ' This overwrites any earlier message. If both steps fail, the result is the
                    ' position table's error text, without its prefix, followed by '//Error en
                    ' AXB:' and the AxB error.
                    retorno = _Table.MSG_Error & "//Error en AXB:" & _TableAxB.MSG_Error
                End If
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Deletes an X node and refreshes the article-per-warehouse node data between one
    ''' BeginTransaction and Commit on the shared connection.
    ''' </summary>
    Public Function Posicion_X_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String
        Dim retorno As String = ""
        Dim _Table As TInvPosicionX
        Try
            If ValidarConexion(pConexion) Then
                ' Begun before either table object is built, so both Remove and
                ' Actualiza_Posicion_Articulo_Nodo fall inside the same transaction.
                _Transaccion.BeginTransaction()
                _Table = New TInvPosicionX(_Transaccion.Conexion)
                ' Only the four key fields are set on Col; Remove works from this composite key.
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Suc_Id = pSuc_Id
                _Table.Col.Bodega_Id = pBodega_Id
                _Table.Col.Posicion_X_Id = pPosicion_X_Id
                If Not _Table.Remove() Then
                    ' Failures are raised as exceptions so that the single Catch rolls back. The
                    ' returned message keeps the '//Error en Posicion X:' prefix.
                    Throw New Exception("//Error en Posicion X:" & _Table.MSG_Error)
                End If
                Dim _TableAxB As New TArticuloXBodega(_Transaccion.Conexion)
                _TableAxB.Col = pDatosAxB
                If Not _TableAxB.Actualiza_Posicion_Articulo_Nodo() Then
                    ' A failed AxB update after a successful Remove also throws, so the removal is
                    ' rolled back together with it.
                    Throw New Exception(_Table.MSG_Error & "//Error en AXB:" & _TableAxB.MSG_Error)
                End If
                ' Commit is reached only when both Remove and the AxB update report success.
                _Transaccion.Commit()
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Transaccion.RollBack()
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Like Posicion_X_Delete, but refuses to delete a node that still has related Y positions,
    ''' returning a fixed message instead.
    ''' </summary>
    Public Function Posicion_X_Delete_Web(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String
        Dim retorno As String = ""
        Dim _Table As TInvPosicionX
        Try
            If ValidarConexion(pConexion) Then
                _Table = New TInvPosicionX(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Suc_Id = pSuc_Id
                _Table.Col.Bodega_Id = pBodega_Id
                _Table.Col.Posicion_X_Id = pPosicion_X_Id

                ' Checked before the transaction starts, so a refusal needs no rollback. The early
                ' Return still passes through Finally, which closes the connection.
                If _Table.Hay_Posiciones_Y_Relacionadas() Then
                    Return "La posición que desea eliminar tiene otras relacionadas. No se puede borrar."
                End If

                _Transaccion.BeginTransaction()

                If Not _Table.Remove() Then
                    Throw New Exception("//Error en Posicion X:" & _Table.MSG_Error)
                End If
                Dim _TableAxB As New TArticuloXBodega(_Transaccion.Conexion)
                _TableAxB.Col = pDatosAxB
                If Not _TableAxB.Actualiza_Posicion_Articulo_Nodo() Then
                    Throw New Exception(_Table.MSG_Error & "//Error en AXB:" & _TableAxB.MSG_Error)
                End If
                _Transaccion.Commit()

            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Transaccion.RollBack()
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Loads one X node by its four-part key. Nothing is returned for an invalid connection, a key
    ''' with no row or an exception, and no message tells these cases apart.
    ''' </summary>
    Public Function Posicion_X_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer) As TRegInvPosicionX
        Dim col As TRegInvPosicionX = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionX(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Suc_Id = pSuc_Id
                _Table.Col.Bodega_Id = pBodega_Id
                _Table.Col.Posicion_X_Id = pPosicion_X_Id
                If _Table.ListKey() Then
                    col = _Table.Col
                End If
            End If
        Catch ex As Exception
            col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return col
    End Function
    ''' <summary>
    ''' Lists X nodes matching the filter via TInvPosicionX.List, returning its Data or an error
    ''' DataSet.
    ''' </summary>
    Public Function Posicion_X_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim dss As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionX(_Transaccion.Conexion)
                If _Table.List(pParam) Then
                    dss = _Table.Data
                Else
                    dss = GenereDSError(_Table.MSG_Error)
                End If
            Else
                dss = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            dss = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return dss
    End Function
    ''' <summary>
    ''' Builds a DataSet of up to three tables for a warehouse: X nodes, then every Y under each X,
    ''' then every Z under each Y.
    ''' </summary>
    Public Function Posicion_XYZ_PorBodega(pConexion As String, pParam As ParamFilter) As DataSet
        ' Starts as an empty DataSet so the success path can add tables to it. Every error path
        ' replaces it with GenereDSError output.
        Dim dss As DataSet = New DataSet
        Try
            Dim dt_X As DataTable = Nothing
            Dim dt_Y As DataTable = Nothing
            Dim dt_Z As DataTable = Nothing
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionX(_Transaccion.Conexion)
                ' X rows come from List_SinDefault, while the Y and Z levels use the plain List of
                ' their table objects.
                If _Table.List_SinDefault(pParam) Then
                    dt_X = _Table.Data.Tables(0)
                    dt_X.TableName = "Posicion_X"
                    Dim _TableY As New TInvPosicionY(_Transaccion.Conexion)
                    For Each dr As DataRow In dt_X.Rows
                        ' pParam is reused as the query filter. Its PosicionX, and later
                        ' PosicionY, are overwritten on each row, so after the loops they hold the
                        ' last row's values.
                        pParam.PosicionX = CInt(dr("Id"))
                        If _TableY.List(pParam) Then
                            ' The first Y result becomes dt_Y and is renamed; later results are
                            ' merged into it. For example, X ids 1 and 2 yielding Y rows (1,1),
                            ' (1,2) and (2,1) end as one three-row Posicion_Y table.
                            If IsNothing(dt_Y) Then
                                dt_Y = _TableY.Data.Tables(0)
                                dt_Y.TableName = "Posicion_Y"
                            Else
                                dt_Y.Merge(_TableY.Data.Tables(0))
                            End If
                        Else
                            ' A failed Y listing discards everything gathered so far and returns
                            ' only the error DataSet. Finally still closes the connection.
                            dss = GenereDSError(_TableY.MSG_Error)
                            Return dss
                        End If
                    Next
                    ' When no X row exists, dt_Y stays Nothing, the Z pass is skipped and the
                    ' result holds only Posicion_X.
                    If Not IsNothing(dt_Y) Then
                        Dim _TableZ As New TInvPosicionZ(_Transaccion.Conexion)
                        For Each dR_Y As DataRow In dt_Y.Rows
                            ' Each Z query takes both coordinates from the Y row: X_Id for the
                            ' parent X and Id for the Y node. Continuing the example, Z is listed
                            ' three times, for (1,1), (1,2) and (2,1).
                            pParam.PosicionX = CInt(dR_Y("X_Id"))
                            pParam.PosicionY = CInt(dR_Y("Id"))
                            If _TableZ.List(pParam) Then
                                If IsNothing(dt_Z) Then
                                    dt_Z = _TableZ.Data.Tables(0)
                                    dt_Z.TableName = "Posicion_Z"
                                Else
                                    dt_Z.Merge(_TableZ.Data.Tables(0))
                                End If
                            Else
                                ' As with Y, one failed Z listing returns only the error DataSet
                                ' and drops the X and Y tables already built.
                                dss = GenereDSError(_TableZ.MSG_Error)
                                Return dss
                            End If
                        Next
                    End If
                    If Not IsNothing(dt_X) Then
                        ' Copies are added because a DataTable can belong to only one DataSet, and
                        ' these tables still belong to the table objects' Data sets; adding them
                        ' directly would throw.
                        dss.Tables.Add(dt_X.Copy)
                    End If
                    If Not IsNothing(dt_Y) Then
                        dss.Tables.Add(dt_Y.Copy)
                    End If
                    If Not IsNothing(dt_Z) Then
                        dss.Tables.Add(dt_Z.Copy)
                    End If
                Else
                    dss = GenereDSError(_Table.MSG_Error)
                End If
            Else
                dss = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            dss = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return dss
    End Function
#End Region
#Region "Posicion Y (Nodo)"
    ''' <summary>
    ''' Inserts a Y node from the caller's record, without a transaction, returning an empty string
    ''' on success.
    ''' </summary>
    Public Function Posicion_Y_Insert(pConexion As String, pDatos As TRegInvPosicionY) As String
        Dim retorno As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionY(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert() Then
                    retorno = _Table.MSG_Error
                End If
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Same two-step, non-transactional update as the X version. The Y node is modified, then the
    ''' article-per-warehouse node data is refreshed even if the first step failed.
    ''' </summary>
    Public Function Posicion_Y_Update(pConexion As String, pDatos As TRegInvPosicionY, pDatosAxB As TRegArticuloXBodega) As String
        Dim retorno As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionY(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify() Then
                    retorno = "//Error en Posicion Y:" & _Table.MSG_Error
                End If
                Dim _TableAxB As New TArticuloXBodega(_Transaccion.Conexion)
                _TableAxB.Col = pDatosAxB
                If Not _TableAxB.Actualiza_Posicion_Articulo_Nodo() Then
                    ' As in the X update, this replaces an earlier error with the position table's
                    ' error text followed by the AxB error.
                    retorno = _Table.MSG_Error & "//Error en AXB:" & _TableAxB.MSG_Error
                End If
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Updates the Y node only through Modify_Impresores; no article-per-warehouse update follows,
    ''' unlike Posicion_Y_Update.
    ''' </summary>
    Public Function Posicion_Y_Update_Impresores(pConexion As String, pDatos As TRegInvPosicionY) As String
        Dim retorno As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionY(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify_Impresores() Then
                    retorno = "//Error modificando ubicaciones Y:" & _Table.MSG_Error
                End If
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Deletes a Y node, keyed by the five id parameters, and refreshes the AxB node data within
    ''' one transaction. Any failure rolls both back and returns the exception message.
    ''' </summary>
    Public Function Posicion_Y_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String
        Dim retorno As String = ""
        Dim _Table As TInvPosicionY
        Try
            If ValidarConexion(pConexion) Then
                _Transaccion.BeginTransaction()
                _Table = New TInvPosicionY(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Suc_Id = pSuc_Id
                _Table.Col.Bodega_Id = pBodega_Id
                _Table.Col.Posicion_X_Id = pPosicion_X_Id
                _Table.Col.Posicion_Y_Id = pPosicion_Y_Id
                If Not _Table.Remove() Then
                    ' Thrown rather than assigned so the Catch rolls back. The message keeps the
                    ' '//Error en Posicion Y:' prefix.
                    Throw New Exception("//Error en Posicion Y:" & _Table.MSG_Error)
                End If
                Dim _TableAxB As New TArticuloXBodega(_Transaccion.Conexion)
                _TableAxB.Col = pDatosAxB
                If Not _TableAxB.Actualiza_Posicion_Articulo_Nodo() Then
                    Throw New Exception(_Table.MSG_Error & "//Error en AXB:" & _TableAxB.MSG_Error)
                End If
                _Transaccion.Commit()
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Transaccion.RollBack()
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Web variant of the Y deletion: it refuses when related Z positions exist, and this check
    ''' runs before the transaction begins.
    ''' </summary>
    Public Function Posicion_Y_Delete_Web(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String
        Dim retorno As String = ""
        Dim _Table As TInvPosicionY
        Try
            If ValidarConexion(pConexion) Then
                _Table = New TInvPosicionY(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Suc_Id = pSuc_Id
                _Table.Col.Bodega_Id = pBodega_Id
                _Table.Col.Posicion_X_Id = pPosicion_X_Id
                _Table.Col.Posicion_Y_Id = pPosicion_Y_Id

                ' An early refusal returns a fixed message without opening a transaction; Finally
                ' still closes the connection.
                If _Table.Hay_Posiciones_Z_Relacionadas() Then
                    Return "La posición que desea eliminar tiene otras relacionadas. No se puede borrar."
                End If

                _Transaccion.BeginTransaction()

                If Not _Table.Remove() Then
                    Throw New Exception("//Error en Posicion Y:" & _Table.MSG_Error)
                End If
                Dim _TableAxB As New TArticuloXBodega(_Transaccion.Conexion)
                _TableAxB.Col = pDatosAxB
                If Not _TableAxB.Actualiza_Posicion_Articulo_Nodo() Then
                    Throw New Exception(_Table.MSG_Error & "//Error en AXB:" & _TableAxB.MSG_Error)
                End If
                _Transaccion.Commit()
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Transaccion.RollBack()
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Loads one Y node by its five-part key. Nothing means an invalid connection, no matching row
    ''' or an exception.
    ''' </summary>
    Public Function Posicion_Y_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer) As TRegInvPosicionY
        Dim col As TRegInvPosicionY = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionY(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Suc_Id = pSuc_Id
                _Table.Col.Bodega_Id = pBodega_Id
                _Table.Col.Posicion_X_Id = pPosicion_X_Id
                _Table.Col.Posicion_Y_Id = pPosicion_Y_Id
                If _Table.ListKey() Then
                    col = _Table.Col
                End If
            End If
        Catch ex As Exception
            col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return col
    End Function
    ''' <summary>
    ''' Lists Y nodes for the filter. Posicion_XYZ_PorBodega calls the same TInvPosicionY.List once
    ''' per X row.
    ''' </summary>
    Public Function Posicion_Y_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim dss As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionY(_Transaccion.Conexion)
                If _Table.List(pParam) Then
                    dss = _Table.Data
                Else
                    dss = GenereDSError(_Table.MSG_Error)
                End If
            Else
                dss = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            dss = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return dss
    End Function
#End Region
#Region "Posicion Z (Nodo)"
    ''' <summary>
    ''' Inserts a Z node from the caller's record, without a transaction, and returns an empty
    ''' string on success or the error text.
    ''' </summary>
    Public Function Posicion_Z_Insert(pConexion As String, pDatos As TRegInvPosicionZ) As String
        Dim retorno As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TInvPosicionZ(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert() Then
                    retorno = _Table.MSG_Error
                End If
            Else
                retorno = "Conexion invalid!"
            End If
        Catch ex As Exception
            retorno = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return retorno
    End Function
#End Region
#End Region

End Class
