' Provides create, update, delete and lookup entry points on TCatalogo for several catalog tables:
' Z positions, incoterms, article taxes, transports and document header formats. Each method first
' checks the connection string with ValidarConexion. It then builds a table object on the
' connection held by _Transaccion, sets Col as needed and calls one data operation on that object.
' In every method a Finally block closes that connection. Write methods return a String that is
' empty on success (or prefixed "ID:" for two inserts) and otherwise holds MSG_Error or an
' exception message, while lookups return a record, a typed list or a DataSet. Posicion_Z_Delete
' is the only method that calls BeginTransaction, Commit and RollBack.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "TInvPosicionZ"
    ''' <summary>
    ''' Updates a Z position and then refreshes the article-by-warehouse node position, with no
    ''' BeginTransaction around the two steps. A Modify failure is only recorded, so the node update
    ''' below still runs. An empty return means both steps returned True.
    ''' </summary>
    Public Function Posicion_Z_Update(ByVal pConexion As String, ByVal pDatos As TRegInvPosicionZ, ByVal pDatosAxB As TRegArticuloXBodega) As String
        ' The empty string is the success value; each failure branch below replaces it rather than
        ' appending to it.
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim InvPosicionZ As New TInvPosicionZ(Me._Transaccion.Conexion)
                InvPosicionZ.Col = pDatos

                ' A failure here does not leave the method; control continues into the node
                ' update.
                If Not InvPosicionZ.Modify() Then
                    vResultado = "//Error en Posicion Z:" & InvPosicionZ.MSG_Error
                End If

                ' Built on the same _Transaccion connection as the Z position object, so both
                ' steps share one open connection.
                Dim AXB As New WELVAVEX.Catalogos.TArticuloXBodega(Me._Transaccion.Conexion)
                AXB.Col = pDatosAxB

                ' On failure this overwrites the earlier result and keeps InvPosicionZ.MSG_Error
                ' without its "//Error en Posicion Z:" prefix. For example, Modify failing with
                ' "a" and this step with "b" gives "a//Error en AXB:b". If only this step fails,
                ' the text starts with whatever MSG_Error held after Modify.
                If Not AXB.Actualiza_Posicion_Articulo_Nodo() Then
                    vResultado = InvPosicionZ.MSG_Error & "//Error en AXB:" & AXB.MSG_Error
                End If
            Else
                ' The String methods return this same literal whenever ValidarConexion returns
                ' False; the DataSet methods wrap it with GenereDSError instead.
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            ' An exception becomes its message text, so the caller receives a String rather than
            ' the exception.
            vResultado = ex.Message
        Finally
            ' Runs on success, on failure and on the rejected-connection branch, so each call ends
            ' by closing the shared _Transaccion connection.
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Same flow as Posicion_Z_Update but calls only Modify_Impresores on the Z position, with no
    ''' node update. An empty string means Modify_Impresores returned True.
    ''' </summary>
    Public Function Posicion_Z_Update_Impresores(ByVal pConexion As String, ByVal pDatos As TRegInvPosicionZ) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim InvPosicionZ As New TInvPosicionZ(Me._Transaccion.Conexion)
                InvPosicionZ.Col = pDatos

                If Not InvPosicionZ.Modify_Impresores() Then
                    vResultado = "//Error modificando ubicaciones Z:" & InvPosicionZ.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
    ''' <summary>
    ''' Calls Modify_Impresores_Codigo_X instead. Its error prefix is the same text as in
    ''' Posicion_Z_Update_Impresores, so the returned message alone does not show which of the two
    ''' ran.
    ''' </summary>
    Public Function Posicion_Z_Update_Impresores_Codigo_X(ByVal pConexion As String, ByVal pDatos As TRegInvPosicionZ) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim InvPosicionZ As New TInvPosicionZ(Me._Transaccion.Conexion)
                InvPosicionZ.Col = pDatos

                If Not InvPosicionZ.Modify_Impresores_Codigo_X() Then
                    vResultado = "//Error modificando ubicaciones Z:" & InvPosicionZ.MSG_Error
                End If

            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Removes the Z position named by its six key fields (company, branch, warehouse, X, Y, Z) and
    ''' refreshes the node position, inside one BeginTransaction/Commit pair. Unlike the update
    ''' methods, each failure is thrown so control jumps straight to the Catch, which calls RollBack
    ''' and returns the message.
    ''' </summary>
    Public Function Posicion_Z_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pPosicion_X_Id As Integer, ByVal pPosicion_Y_Id As Integer, ByVal pPosicion_Z_Id As Integer, ByVal pDatosAxB As TRegArticuloXBodega) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                ' Started only after ValidarConexion accepts the string; both table objects below
                ' are created on this same _Transaccion connection.
                Me._Transaccion.BeginTransaction()

                Dim InvPosicionZ As New TInvPosicionZ(Me._Transaccion.Conexion)
                ' Only the key fields are set; every other Col field keeps the value a new
                ' TInvPosicionZ starts with.
                With InvPosicionZ.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Bodega_Id = pBodega_Id
                    .Posicion_X_Id = pPosicion_X_Id
                    .Posicion_Y_Id = pPosicion_Y_Id
                    .Posicion_Z_Id = pPosicion_Z_Id
                End With

                ' Throwing here skips the node update and the Commit.
                If Not InvPosicionZ.Remove() Then
                    Throw New Exception("//Error en Posicion Z:" & InvPosicionZ.MSG_Error)
                End If

                Dim AXB As New WELVAVEX.Catalogos.TArticuloXBodega(Me._Transaccion.Conexion)
                AXB.Col = pDatosAxB

                If Not AXB.Actualiza_Posicion_Articulo_Nodo() Then
                    ' The thrown text puts InvPosicionZ.MSG_Error, as Remove left it, before the
                    ' "//Error en AXB:" marker and the node error.
                    Throw New Exception(InvPosicionZ.MSG_Error & "//Error en AXB:" & AXB.MSG_Error)
                End If

                ' Reached only when Remove and Actualiza_Posicion_Articulo_Nodo both returned
                ' True; the result then stays empty.
                Me._Transaccion.Commit()
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            ' Runs for every caught exception, including the two thrown above, before the message
            ' becomes the return value.
            Me._Transaccion.RollBack()
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Loads one Z position by its six key fields. It returns Nothing when the connection is
    ''' rejected, when ListKey returns False, or when an exception occurs, so the caller cannot tell
    ''' these cases apart.
    ''' </summary>
    Public Function Posicion_Z_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pPosicion_X_Id As Integer, ByVal pPosicion_Y_Id As Integer, ByVal pPosicion_Z_Id As Integer) As TRegInvPosicionZ
        Dim vResultado As TRegInvPosicionZ = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim InvPosicionZ As New TInvPosicionZ(Me._Transaccion.Conexion)

                With InvPosicionZ.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Bodega_Id = pBodega_Id
                    .Posicion_X_Id = pPosicion_X_Id
                    .Posicion_Y_Id = pPosicion_Y_Id
                    .Posicion_Z_Id = pPosicion_Z_Id
                End With

                If InvPosicionZ.ListKey() Then
                    ' Returns the same Col object whose key fields were set above, in whatever
                    ' state ListKey left it.
                    vResultado = InvPosicionZ.Col
                End If

            End If
        Catch ex As Exception
            ' The exception message is discarded; the caller only sees Nothing.
            vResultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Runs the filtered List query and returns its Data. When List fails, the connection is
    ''' rejected or an exception occurs, it returns a DataSet from GenereDSError carrying the
    ''' message instead of Nothing.
    ''' </summary>
    Public Function Posicion_Z_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vResultado As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim InvPosicionZ As New TInvPosicionZ(Me._Transaccion.Conexion)
                If InvPosicionZ.List(pParam) Then
                    vResultado = InvPosicionZ.Data
                Else
                    ' Turns the table object's error text into a DataSet, so every failure path
                    ' here still yields a DataSet.
                    vResultado = Me.GenereDSError(InvPosicionZ.MSG_Error)
                End If
            Else
                vResultado = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Same flow as Posicion_Z_List but calls Lista_Nombre_Con_Codigo. It has no access modifier,
    ''' so it takes the default Public access that Visual Basic gives class methods.
    ''' </summary>
    Function Posicion_Z_Lista_Nombre_Con_Codigo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vResultado As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim InvPosicionZ As New WELVAVEX.Catalogos.TInvPosicionZ(Me._Transaccion.Conexion)
                If InvPosicionZ.Lista_Nombre_Con_Codigo(pParam) Then
                    vResultado = InvPosicionZ.Data
                Else
                    vResultado = Me.GenereDSError(InvPosicionZ.MSG_Error)
                End If
            Else
                vResultado = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Sets only company, branch and printer id on Col and returns what ExisteImpresorAsociado
    ''' reports. A rejected connection gives False.
    ''' </summary>
    Public Function Posicion_Z_ExisteImpresor(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pImpresor As Integer) As Boolean
        Dim vResultado As Boolean = False
        Try

            If Me.ValidarConexion(pConexion) Then
                Dim InvPosicionZ As New TInvPosicionZ(Me._Transaccion.Conexion)
                InvPosicionZ.Col.Emp_Id = pEmpresa
                InvPosicionZ.Col.Suc_Id = pSucursal
                InvPosicionZ.Col.Impresor_Id = pImpresor
                ' The Boolean comes straight from the table object, with no MSG_Error check.
                vResultado = InvPosicionZ.ExisteImpresorAsociado()
            Else
                vResultado = False
            End If

        Catch ex As Exception
            ' Unlike every other method here, exceptions are rethrown to the caller; the Finally
            ' still closes the connection first.
            Throw
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function
#End Region

#Region "TIncoterm"
    ''' <summary>
    ''' Inserts an incoterm. On success it returns "ID:" followed by Col.Incoterm_Id as it stands
    ''' after Insert, so an id of 12 yields "ID:12". On failure it returns MSG_Error, so success is
    ''' recognised by the "ID:" prefix rather than an empty string.
    ''' </summary>
    Public Function Incoterm_Insert(ByVal pConexion As String, ByVal pDatos As TRegIncoterm) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Incoterm As New TIncoterm(Me._Transaccion.Conexion)

                Incoterm.Col = pDatos
                If Not Incoterm.Insert() Then
                    vResultado = Incoterm.MSG_Error
                Else
                    ' CStr renders the Integer id as plain decimal text after the prefix.
                    vResultado = "ID:" & CStr(Incoterm.Col.Incoterm_Id)
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Hands the whole pDatos record to Modify; an empty string means Modify returned True.
    ''' </summary>
    Public Function Incoterm_Update(ByVal pConexion As String, ByVal pDatos As TRegIncoterm) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Incoterm As New TIncoterm(Me._Transaccion.Conexion)

                Incoterm.Col = pDatos

                If Not Incoterm.Modify() Then
                    vResultado = Incoterm.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Deletes by company and incoterm id only; all other Col fields keep the defaults of a new
    ''' TIncoterm.
    ''' </summary>
    Public Function Incoterm_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pIncoterm_Id As Integer) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Incoterm As New TIncoterm(Me._Transaccion.Conexion)

                Incoterm.Col.Emp_Id = pEmp_Id
                Incoterm.Col.Incoterm_Id = pIncoterm_Id

                If Not Incoterm.Remove() Then
                    vResultado = Incoterm.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Same lookup contract as Posicion_Z_ListKey: the filled Col on success, otherwise Nothing for
    ''' a rejected connection, a False ListKey or an exception.
    ''' </summary>
    Public Function Incoterm_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pIncoterm_Id As Integer) As TRegIncoterm
        Dim vResultado As TRegIncoterm = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Incoterm As New TIncoterm(Me._Transaccion.Conexion)

                Incoterm.Col.Emp_Id = pEmp_Id
                Incoterm.Col.Incoterm_Id = pIncoterm_Id

                If Incoterm.ListKey() Then
                    vResultado = Incoterm.Col
                End If

            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Mirrors Posicion_Z_List: Data on success and a GenereDSError DataSet on every failure path.
    ''' </summary>
    Public Function Incoterm_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vResultado As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Incoterm As New TIncoterm(Me._Transaccion.Conexion)
                If Incoterm.List(pParam) Then
                    vResultado = Incoterm.Data
                Else
                    vResultado = Me.GenereDSError(Incoterm.MSG_Error)
                End If
            Else
                vResultado = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

#End Region ' TIncoterm

#Region "TImpuestoArticulo"

    ''' <summary>
    ''' Inserts an article tax row. Unlike Incoterm_Insert, success returns an empty string with no
    ''' id.
    ''' </summary>
    Public Function ImpuestoArticulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegImpuestoArticulo) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ART As New TImpuestoArticulo(Me._Transaccion.Conexion)
                ART.Col = pDatos
                If Not ART.Insert() Then
                    vResultado = ART.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Hands pDatos to Modify; the result is empty on success, otherwise MSG_Error, the validation
    ''' literal or the exception message.
    ''' </summary>
    Public Function ImpuestoArticulo_Update(ByVal pConexion As String, ByVal pDatos As TRegImpuestoArticulo) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ART As New TImpuestoArticulo(Me._Transaccion.Conexion)
                ART.Col = pDatos
                If Not ART.Modify() Then
                    vResultado = ART.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' The key is company, tax id and article id, where the article id is a String and the other
    ''' two are Integer.
    ''' </summary>
    Public Function ImpuestoArticulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pImpuesto_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ART As New TImpuestoArticulo(Me._Transaccion.Conexion)
                ART.Col.Emp_Id = pEmp_Id
                ART.Col.Impuesto_Id = pImpuesto_Id
                ART.Col.Articulo_Id = pArticulo_Id
                If Not ART.Remove() Then
                    vResultado = ART.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Sets the same three key fields as ImpuestoArticulo_Delete, in a different order that has no
    ''' effect, and returns Col or Nothing.
    ''' </summary>
    Public Function ImpuestoArticulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pImpuesto_Id As Integer, ByVal pArticulo_Id As String) As TRegImpuestoArticulo
        Dim vResultado As TRegImpuestoArticulo = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ART As New TImpuestoArticulo(Me._Transaccion.Conexion)
                ART.Col.Emp_Id = pEmp_Id
                ART.Col.Articulo_Id = pArticulo_Id
                ART.Col.Impuesto_Id = pImpuesto_Id

                If ART.ListKey() Then
                    vResultado = ART.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Returns a typed list rather than a DataSet. Company and article are copied from pParam into
    ''' Col and pParam is also passed, so Lista has them in both places. Any failure gives Nothing,
    ''' not an error list.
    ''' </summary>
    Public Function ImpuestoArticulo_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegImpuestoArticulo)
        Dim vResultado As List(Of TRegImpuestoArticulo) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ART As New TImpuestoArticulo(Me._Transaccion.Conexion)
                ART.Col.Emp_Id = pParam.Empresa
                ART.Col.Articulo_Id = pParam.Articulo
                ' The list is whatever Lista returns; no MSG_Error check is made here.
                vResultado = ART.Lista(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Saves through SalvarImpuestoXArticulo instead of Insert or Modify, with the same
    ''' empty-or-message String result.
    ''' </summary>
    Public Function ImpuestoArticulo_Guardar(ByVal pConexion As String, ByVal pDatos As TRegImpuestoArticulo) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ART As New TImpuestoArticulo(Me._Transaccion.Conexion)
                ART.Col = pDatos
                If Not ART.SalvarImpuestoXArticulo() Then
                    vResultado = ART.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Removes through EliminarImpuestoXArticulo using the same three-field key as
    ''' ImpuestoArticulo_Delete.
    ''' </summary>
    Public Function ImpuestoArticulo_Eliminar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pImpuesto_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim ART As New TImpuestoArticulo(Me._Transaccion.Conexion)
                ART.Col.Emp_Id = pEmp_Id
                ART.Col.Articulo_Id = pArticulo_Id
                ART.Col.Impuesto_Id = pImpuesto_Id
                If Not ART.EliminarImpuestoXArticulo() Then
                    vResultado = ART.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

#End Region ' TImpuestoArticulo

#Region "TTransporte"

    ''' <summary>
    ''' Mirrors Incoterm_Insert: "ID:" plus Col.Transporte_Id after Insert on success (id 5 gives
    ''' "ID:5"), MSG_Error on failure.
    ''' </summary>
    Public Function Transporte_Insert(ByVal pConexion As String, ByVal pDatos As TRegTransporte) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Transporte As New TTransporte(Me._Transaccion.Conexion)

                Transporte.Col = pDatos
                If Not Transporte.Insert() Then
                    vResultado = Transporte.MSG_Error
                Else
                    vResultado = "ID:" & CStr(Transporte.Col.Transporte_Id)
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Hands pDatos to Modify; an empty string means success.
    ''' </summary>
    Public Function Transporte_Update(ByVal pConexion As String, ByVal pDatos As TRegTransporte) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Transporte As New TTransporte(Me._Transaccion.Conexion)

                Transporte.Col = pDatos

                If Not Transporte.Modify() Then
                    vResultado = Transporte.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Deletes by company and transport id only; other Col fields keep the defaults of a new
    ''' TTransporte.
    ''' </summary>
    Public Function Transporte_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTransporte_Id As Integer) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Transporte As New TTransporte(Me._Transaccion.Conexion)

                Transporte.Col.Emp_Id = pEmp_Id
                Transporte.Col.Transporte_Id = pTransporte_Id

                If Not Transporte.Remove() Then
                    vResultado = Transporte.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Returns the Col filled by ListKey, or Nothing for a rejected connection, a False ListKey or
    ''' an exception.
    ''' </summary>
    Public Function Transporte_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTransporte_Id As Integer) As TRegTransporte
        Dim vResultado As TRegTransporte = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Transporte As New TTransporte(Me._Transaccion.Conexion)

                Transporte.Col.Emp_Id = pEmp_Id
                Transporte.Col.Transporte_Id = pTransporte_Id

                If Transporte.ListKey() Then
                    vResultado = Transporte.Col
                End If

            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Passes pParam straight to Lista without setting any Col fields, unlike
    ''' ImpuestoArticulo_Lista. A rejected connection or an exception gives Nothing.
    ''' </summary>
    Public Function Transporte_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTransporte)
        Dim vResultado As List(Of TRegTransporte) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Obj As New TTransporte(Me._Transaccion.Conexion)
                vResultado = Obj.Lista(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

#End Region ' TTransporte

#Region "TFormat_Doc_Encabezado"

    ''' <summary>
    ''' Inserts a document header format; unlike the incoterm and transport inserts, success returns
    ''' an empty string with no id.
    ''' </summary>
    Public Function Format_Doc_Encabezado_Insert(ByVal pConexion As String, ByVal pDatos As TRegFormat_Doc_Encabezado) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Format_Doc_Encabezado As New TFormat_Doc_Encabezado(Me._Transaccion.Conexion)

                Format_Doc_Encabezado.Col = pDatos
                If Not Format_Doc_Encabezado.Insert() Then
                    vResultado = Format_Doc_Encabezado.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Hands pDatos to Modify; the result is empty on success, otherwise MSG_Error, the validation
    ''' literal or the exception message.
    ''' </summary>
    Public Function Format_Doc_Encabezado_Update(ByVal pConexion As String, ByVal pDatos As TRegFormat_Doc_Encabezado) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Format_Doc_Encabezado As New TFormat_Doc_Encabezado(Me._Transaccion.Conexion)

                Format_Doc_Encabezado.Col = pDatos

                If Not Format_Doc_Encabezado.Modify() Then
                    vResultado = Format_Doc_Encabezado.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    Public Function Format_Doc_Encabezado_Delete(ByVal pConexion As String) As String
        Dim vResultado As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Format_Doc_Encabezado As New TFormat_Doc_Encabezado(Me._Transaccion.Conexion)


                If Not Format_Doc_Encabezado.Remove() Then
                    vResultado = Format_Doc_Encabezado.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If

        Catch ex As Exception
            vResultado = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Looks up a header format by its Documento string alone. It returns Col, or Nothing for a
    ''' rejected connection, a False ListKey or an exception.
    ''' </summary>
    Public Function Format_Doc_Encabezado_ListKey(ByVal pConexion As String, ByVal pDocumento As String) As TRegFormat_Doc_Encabezado
        Dim vResultado As TRegFormat_Doc_Encabezado = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Format_Doc_Encabezado As New TFormat_Doc_Encabezado(Me._Transaccion.Conexion)

                Format_Doc_Encabezado.Col.Documento = pDocumento

                If Format_Doc_Encabezado.ListKey() Then
                    vResultado = Format_Doc_Encabezado.Col
                End If

            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Same DataSet contract as Posicion_Z_List: Data on success, and a GenereDSError DataSet built
    ''' from MSG_Error, the validation literal or the exception message otherwise.
    ''' </summary>
    Public Function Format_Doc_Encabezado_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vResultado As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Format_Doc_Encabezado As New TFormat_Doc_Encabezado(Me._Transaccion.Conexion)
                If Format_Doc_Encabezado.List(pParam) Then
                    vResultado = Format_Doc_Encabezado.Data
                Else
                    vResultado = Me.GenereDSError(Format_Doc_Encabezado.MSG_Error)
                End If
            Else
                vResultado = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            vResultado = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

#End Region ' TFormat_Doc_Encabezado

End Class
