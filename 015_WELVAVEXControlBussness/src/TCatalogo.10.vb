' Exposes create, update, delete, key lookup and list operations for level 2, 3 and 4 article
' subcategories, departments, brands and Nauca records, each as a public method of the partial
' TCatalogo class. Every method follows the same path: it calls ValidarConexion with the
' connection text, builds a fresh catalog object from the Catalogos namespace on the shared
' _Transaccion.Conexion, loads the input into its Col record, runs one operation, and closes that
' connection in a Finally block. No catalog object survives between calls, so the only state the
' methods share is the inherited _Transaccion. Write operations report through a string: empty for
' success, "ID:" plus the new key after an insert, otherwise an error text. Read operations return
' the record or list, or Nothing when validation fails, nothing is found or an exception is
' caught.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits WELVAVEX.ControlBussness.TControlBusiness

    ''' <summary>
    ''' Returns an empty string on success, so callers must treat any non-empty result as failure.
    ''' The failure text may be "Conexion invalid!", the catalog's MSG_Error, or an exception
    ''' message, and all three arrive through the same string.
    ''' </summary>
    Public Function SubCategoriaArtNivel2_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The catalog object is built only after ValidarConexion succeeds, because it is
                ' handed _Transaccion.Conexion, which the validation step prepares.
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel2(_Transaccion.Conexion)
                vCat.Col = pDatos
                ' Modify reports failure as False and leaves the reason in MSG_Error; that text is
                ' passed back unchanged, and on success vResult keeps its initial empty value.
                If (Not vCat.Modify()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Any exception thrown during validation or the update is turned into its message
            ' text, so this method does not throw for errors raised inside the Try.
            vResult = ex.Message
        Finally
            ' The Finally block closes the connection on every exit path, including the
            ' validation-failure branch and the Catch branch, so each call leaves the shared
            ' connection closed for the next one.
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Deletes the record identified by the key fields inside pDatos and follows the same result
    ''' convention as the update method: an empty string on success and error text otherwise.
    ''' </summary>
    Public Function SubCategoriaArtNivel2_Delete(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel2(_Transaccion.Conexion)
                vCat.Col = pDatos
                ' Remove works on whatever key values pDatos carries once it is assigned to Col; a
                ' False result means the removal did not happen, and MSG_Error says why.
                If (Not vCat.Remove()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Looks up a single record using the key fields in pDatos and returns the filled record, or
    ''' Nothing when it is not found.
    ''' </summary>
    Public Function SubCategoriaArtNivel2_ListKey(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2) As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2
        Dim vResult As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2 = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel2(_Transaccion.Conexion)
                vCat.Col = pDatos
                ' When ListKey returns True, vCat.Col holds the record read back, which may be the
                ' same object that was passed in as pDatos.
                If (vCat.ListKey()) Then
                    vResult = vCat.Col
                End If
            End If
        Catch ex As Exception
            ' A failed lookup, an invalid connection and a caught exception all produce Nothing,
            ' so a caller cannot tell these cases apart from the return value.
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' This method has no Catch block, unlike ListKey. An exception from ValidarConexion or
    ''' ListKeyByNombre reaches the caller instead of turning into Nothing.
    ''' </summary>
    Public Function SubCategoriaArtNivel2_ListKeyByNombre(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2) As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2
        Dim vResult As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2 = Nothing
        Try
        ' The connection is validated before the name-based lookup, and the Finally below still
        ' closes the connection when this check fails.
        If ValidarConexion(pConexion) Then
            Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel2(_Transaccion.Conexion)
            vCat.Col = pDatos
            ' A True result from ListKeyByNombre means vCat.Col now holds the matching record; on
            ' False, vResult stays Nothing.
            If (vCat.ListKeyByNombre()) Then
                vResult = vCat.Col
            End If
        End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Returns the records selected by pParam. The filter is passed straight to the catalog's
    ''' Lista, and this layer does not inspect it.
    ''' </summary>
    Public Function SubCategoriaArtNivel2_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel2(_Transaccion.Conexion)
                ' Nothing is assigned to Col before this call, so the filter in pParam is the only
                ' input the list query receives from this method.
                vResult = vCat.Lista(pParam)
            End If
        Catch ex As Exception
            ' Returns Nothing instead of an empty list on failure, so callers must check for
            ' Nothing before they iterate.
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Same flow as the filtered list, but it calls the catalog's Lista_Todos with the same pParam.
    ''' The difference in which rows come back lies inside the catalog class.
    ''' </summary>
    Public Function SubCategoriaArtNivel2_Lista_Todos(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel2) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel2(_Transaccion.Conexion)
                vResult = vCat.Lista_Todos(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Inserts a level 3 subcategory. On success it returns "ID:" followed by the key that Insert
    ''' left in vCat.Col.SubCategoria3_Id.
    ''' </summary>
    Public Function SubCategoriaArtNivel3_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel3(_Transaccion.Conexion)
                vCat.Col = pDatos
                ' On failure the result is MSG_Error without the "ID:" prefix, and callers use
                ' that prefix to tell a new key apart from an error text.
                If (Not vCat.Insert()) Then
                    vResult = vCat.MSG_Error
                Else
                    ' The & operator converts the key to text, so a new SubCategoria3_Id of 42
                    ' produces "ID:42", and the key is the text after the first three characters.
                    vResult = "ID:" & vCat.Col.SubCategoria3_Id
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Updates a level 3 subcategory under the same rule as level 2: an empty string means success.
    ''' </summary>
    Public Function SubCategoriaArtNivel3_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel3(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Modify()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Deletes the level 3 subcategory identified by the key fields in pDatos and returns an empty
    ''' string on success.
    ''' </summary>
    Public Function SubCategoriaArtNivel3_Delete(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel3(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Remove()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Reads one level 3 subcategory by key. It returns Nothing when the record is not found, when
    ''' the connection is invalid or when an exception is caught.
    ''' </summary>
    Public Function SubCategoriaArtNivel3_ListKey(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3) As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3
        Dim vResult As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3 = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel3(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (vCat.ListKey()) Then
                    vResult = vCat.Col
                End If
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Same rules as the level 2 version: no Catch, and exceptions propagate to the caller.
    ''' </summary>
    Public Function SubCategoriaArtNivel3_ListKeyByNombre(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3) As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3
        Dim vResult As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3 = Nothing
        Try
        ' Validation comes first here too, and the connection is closed in Finally whether or not
        ' the lookup ran.
        If ValidarConexion(pConexion) Then
            Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel3(_Transaccion.Conexion)
            vCat.Col = pDatos
            If (vCat.ListKeyByNombre()) Then
                vResult = vCat.Col
            End If
        End If
        Finally
            ' The connection is closed even when an exception propagates, because Finally runs
            ' before the exception leaves the method.
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Same rules as the level 2 version: no Catch, and exceptions propagate to the caller.
    ''' </summary>
    Public Function SubCategoriaArtNivel4_ListKeyByNombre(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4) As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4
        Dim vResult As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4 = Nothing
        Try
        ' Uses the level 4 catalog but keeps the same layout as the other name lookups: validate,
        ' assign Col, look up, then close in Finally.
        If ValidarConexion(pConexion) Then
            Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel4(_Transaccion.Conexion)
            vCat.Col = pDatos
            If (vCat.ListKeyByNombre()) Then
                vResult = vCat.Col
            End If
        End If
        Finally
            ' Closes the shared connection before the result or an exception leaves the method.
            _Transaccion.Conexion.Close()
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Returns the level 3 subcategories selected by pParam, or Nothing on an invalid connection or
    ''' a caught exception.
    ''' </summary>
    Public Function SubCategoriaArtNivel3_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel3(_Transaccion.Conexion)
                vResult = vCat.Lista(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Calls Lista_Todos on the level 3 catalog and uses the same Nothing-on-failure rule as the
    ''' filtered list.
    ''' </summary>
    Public Function SubCategoriaArtNivel3_Lista_Todos(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel3) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel3(_Transaccion.Conexion)
                vResult = vCat.Lista_Todos(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Inserts a level 4 subcategory. On success it returns "ID:" followed by SubCategoria4_Id as
    ''' Insert left it in vCat.Col.
    ''' </summary>
    Public Function SubCategoriaArtNivel4_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel4(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Insert()) Then
                    vResult = vCat.MSG_Error
                Else
                    ' The & operator turns the numeric key into text, so a key of 7 gives "ID:7".
                    vResult = "ID:" & vCat.Col.SubCategoria4_Id
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Updates a level 4 subcategory. It returns an empty string when Modify succeeds and error
    ''' text otherwise.
    ''' </summary>
    Public Function SubCategoriaArtNivel4_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel4(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Modify()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Deletes the level 4 subcategory identified by the key fields in pDatos, with the same string
    ''' result convention.
    ''' </summary>
    Public Function SubCategoriaArtNivel4_Delete(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel4(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Remove()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Reads one level 4 subcategory by key and returns the record that ListKey filled, or Nothing.
    ''' </summary>
    Public Function SubCategoriaArtNivel4_ListKey(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4) As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4
        Dim vResult As WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4 = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel4(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (vCat.ListKey()) Then
                    vResult = vCat.Col
                End If
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Returns the level 4 subcategories selected by pParam, or Nothing when validation fails or an
    ''' exception is caught.
    ''' </summary>
    Public Function SubCategoriaArtNivel4_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel4(_Transaccion.Conexion)
                vResult = vCat.Lista(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Calls Lista_Todos on the level 4 catalog under the same rules as the filtered list.
    ''' </summary>
    Public Function SubCategoriaArtNivel4_Lista_Todos(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel4(_Transaccion.Conexion)
                vResult = vCat.Lista_Todos(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Returns a list of level 4 subcategory records for one company. The query is driven only by
    ''' the company id placed in Col, not by a filter object.
    ''' </summary>
    Public Function Lista_Id_Nombre_Niveles_Categorias(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArtNivel4) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TSubCategoriaArtNivel4(_Transaccion.Conexion)
                ' This writes into the Col record the new catalog already holds, so the
                ' constructor must provide a non-null Col; Emp_Id is the only field set before the
                ' query runs.
                vCat.Col.Emp_Id = pEmp_Id
                ' Lista_Id_Nombre_Niveles_Categorias takes no arguments, so the company set on Col
                ' just above is its only input from this method.
                vResult = vCat.Lista_Id_Nombre_Niveles_Categorias()
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Inserts a department. On success it returns "ID:" joined with Depto_Id converted by
    ''' ToString, so a key of 15 yields "ID:15".
    ''' </summary>
    Public Function Departamento_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDepartamento) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TDepartamento(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Insert()) Then
                    vResult = vCat.MSG_Error
                Else
                    ' The + operator is safe here because ToString makes both operands strings, so
                    ' this is text concatenation and not numeric addition.
                    vResult = "ID:" + vCat.Col.Depto_Id.ToString()
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Updates a department from pDatos and returns an empty string on success, or MSG_Error or the
    ''' exception message on failure.
    ''' </summary>
    Public Function Departamento_Update(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDepartamento) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TDepartamento(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Modify()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Unlike the subcategory deletes, this one takes the company id and department id as separate
    ''' integers rather than a full record.
    ''' </summary>
    Public Function Departamento_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDepto_Id As Integer) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TDepartamento(_Transaccion.Conexion)
                ' Both key parts are written into the Col record the catalog was created with, and
                ' Remove acts on that pair; for example company 1 with department 15 targets only
                ' that combination.
                vCat.Col.Emp_Id = pEmp_Id
                vCat.Col.Depto_Id = pDepto_Id
                If (Not vCat.Remove()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Looks up one department by company and department id and returns the filled record, or
    ''' Nothing when it is not found or on any failure.
    ''' </summary>
    Public Function Departamento_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDepto_Id As Integer) As WELVAVEX.AccesoTablas.TRegDepartamento
        Dim vResult As WELVAVEX.AccesoTablas.TRegDepartamento = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TDepartamento(_Transaccion.Conexion)
                vCat.Col.Emp_Id = pEmp_Id
                vCat.Col.Depto_Id = pDepto_Id
                ' On True, vCat.Col has been filled by ListKey and is returned as is.
                If (vCat.ListKey()) Then
                    vResult = vCat.Col
                End If
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Returns the departments selected by pParam, or Nothing instead of an empty list when
    ''' validation fails or an exception is caught.
    ''' </summary>
    Public Function Departamento_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDepartamento)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegDepartamento) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TDepartamento(_Transaccion.Conexion)
                vResult = vCat.Lista(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Lists the departments of one company by setting only Emp_Id on Col and then calling
    ''' Lista_Departamento_General.
    ''' </summary>
    Public Function Departamento_Lista_General(pConexion As String, pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegDepartamento)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegDepartamento) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TDepartamento(_Transaccion.Conexion)
                ' Lista_Departamento_General takes no arguments, so this assignment is how the
                ' company id reaches it.
                vCat.Col.Emp_Id = pEmp_Id
                vResult = vCat.Lista_Departamento_General()
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Uses the catalog's Modify_Imagenes instead of Modify, but keeps the same result string:
    ''' empty on success and error text otherwise.
    ''' </summary>
    Public Function Departamento_Update_Imagenes(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDepartamento) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TDepartamento(_Transaccion.Conexion)
                vCat.Col = pDatos
                ' A False result from Modify_Imagenes puts MSG_Error into the result, just as the
                ' ordinary update does.
                If (Not vCat.Modify_Imagenes()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Inserts a brand. On success it returns "ID:" plus Marca_Id converted with ToString, so a new
    ''' key of 3 gives "ID:3".
    ''' </summary>
    Public Function Marca_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegMarca) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TMarca(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Insert()) Then
                    vResult = vCat.MSG_Error
                Else
                    vResult = "ID:" + vCat.Col.Marca_Id.ToString()
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Updates a brand from pDatos. An empty result means success, and any other text describes the
    ''' failure.
    ''' </summary>
    Public Function Marca_Update(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegMarca) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TMarca(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Modify()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Deletes a brand identified by the company id and brand id pair written into the catalog's
    ''' Col record.
    ''' </summary>
    Public Function Marca_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMarca_Id As Integer) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TMarca(_Transaccion.Conexion)
                vCat.Col.Emp_Id = pEmp_Id
                vCat.Col.Marca_Id = pMarca_Id
                If (Not vCat.Remove()) Then
                    vResult = vCat.MSG_Error
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Reads one brand by company and brand id and returns the record ListKey filled, or Nothing
    ''' when it is not found or on any failure.
    ''' </summary>
    Public Function Marca_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMarca_Id As Integer) As WELVAVEX.AccesoTablas.TRegMarca
        Dim vResult As WELVAVEX.AccesoTablas.TRegMarca = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TMarca(_Transaccion.Conexion)
                vCat.Col.Emp_Id = pEmp_Id
                vCat.Col.Marca_Id = pMarca_Id
                If (vCat.ListKey()) Then
                    vResult = vCat.Col
                End If
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Returns the brands selected by pParam, or Nothing when the connection is invalid or an
    ''' exception is caught.
    ''' </summary>
    Public Function Marca_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMarca)
        Dim vResult As List(Of WELVAVEX.AccesoTablas.TRegMarca) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TMarca(_Transaccion.Conexion)
                vResult = vCat.Lista(pParam)
            End If
        Catch ex As Exception
            vResult = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

    ''' <summary>
    ''' Inserts a Nauca record and, on success, returns "ID:" joined with the Nauca_Id value from
    ''' vCat.Col; on failure it returns the catalog error, "Conexion invalid!" or the exception
    ''' message.
    ''' </summary>
    Public Function Nauca_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegNauca) As String
        Dim vResult As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vCat As New WELVAVEX.Catalogos.TNauca(_Transaccion.Conexion)
                vCat.Col = pDatos
                If (Not vCat.Insert()) Then
                    vResult = vCat.MSG_Error
                Else
                    vResult = "ID:" + vCat.Col.Nauca_Id
                End If
            Else
                vResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResult = ex.Message
        Finally
            ' Closes the shared connection last, as every method here does, so the next call
            ' starts from a closed connection and depends on ValidarConexion to prepare it again.
            _Transaccion.Conexion.Close()
        End Try

        Return vResult
    End Function

End Class
