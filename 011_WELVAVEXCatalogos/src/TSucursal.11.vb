' Builds and runs the branch catalog's queries for accounting and treasury screens, and maintains
' the branch-client and chain-provider links. Every query goes through a TQuery on the shared
' _Transaccion connection: selected fields, FROM tables, then WHERE conditions, where a
' field-to-field equality works as a join between aliases. The listing methods replace the
' contents of _Data with the result, set _Eof, clear _MsgError and initialize _Cols. Other methods
' fill _Cliente_Asociado or _Cadenas instead. On any failure a method logs through Save_Msg,
' stores the text in _MsgError and returns False, so callers check the Boolean first and then read
' the message.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TSucursal
    Inherits TManagerTable


#Region "FrongEnd Contabilidad"

#Region "Sucursal x Cliente"
    ''' <summary>
    ''' Lists the branches and clients assigned to a distribution center, taken from
    ''' Sucursal_x_Cedi. The caller must set _Cols.Emp_Id and _Cols.Suc_Id first. Each row carries
    ''' the three ids plus readable labels for the branch and the client.
    ''' </summary>
    Public Function Lista_Relacion_Sucursal_Cliente_CEDI() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Suc_Id"))
            Q.Selected(New TField("A", "Cadena_Id"))
            Q.Selected(New TField("A", "Cliente_Id"))
            ' TConcat joins the id and the name with the " - " separator under the alias Sucursal,
            ' so branch 5 named Centro is shown as one label column rather than two.
            Q.Selected(New TConcat("S", "Suc_Id", "S", "Suc_Nombre", "Sucursal", " - "))
            Q.Selected(New TConcat("C", "Cliente_Id", "C", "CLiente_Nombre", "Cliente", " - "))

            Q.From(New TFrom("Sucursal_x_Cedi", "A", True))
            Q.From(New TFrom("Sucursal", "S", True))
            Q.From(New TFrom("Cliente", "C", True))

            ' The current record's Suc_Id is compared with Cedi_Id, so this branch acts as the
            ' distribution center and the rows are what hang off it.
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            ' These equalities join S and C to A on company and id, so a link whose branch or
            ' client row does not exist is left out.
            Q.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            Q.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

            If (Q.Open) Then
                ' _Eof is taken from the row count before Clear runs, and Clear drops the previous
                ' tables so _Data holds only this result.
                _Eof = (Q.RowCount <= 0)
                Clear()

                _Data.Tables.Add(Q.Data)
                _MsgError = ""

                ' _Cols is initialized only after the query has already read its Emp_Id and Suc_Id
                ' values.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q.MSG_Error, "Lista_Suc_Excluyendo_Actual")

                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the branch-client links inside one transaction, deleting the current links before
    ''' adding the new set. A False from either helper becomes an exception, so the catch rolls back
    ''' both steps and the previous links stay intact.
    ''' </summary>
    Public Function Guardar_Relacion_Sucursal_Cliente() As Boolean
        Try

            _Transaccion.BeginTransaction()

            If (Borrar_Relacion_SC_Actual() = False) Then
                ' Rethrowing the helper's own _MsgError lets the single catch block log it and
                ' keep it as the returned message.
                Throw New Exception(_MsgError)
            End If

            If (Agregar_Nueva_Relacion_SC() = False) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            ' Rolling back here also undoes the deletion when the insert fails, so no partial
            ' state is committed.
            _Transaccion.RollBack()

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' No transaction is opened here, unlike the save, so the deletion runs under whatever state
    ''' _Transaccion already has.
    ''' </summary>
    Public Function Eliminar_Relacion_Sucursal_Cliente() As Boolean
        Try

            If (Borrar_Relacion_SC_Actual_Cadena() = False) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Sucursal x ProveedorCadena"
    ''' <summary>
    ''' Deletes the chain links of the provider pProveedorId, turning the helper's False into the
    ''' same log-and-return-False path as the other methods.
    ''' </summary>
    Public Function Eliminar_Relacion_Cadena_Proveedor(pProveedorId As Integer) As Boolean
        Try

            If (Borrar_Relacion_Actual_ProveedorCadena(pProveedorId) = False) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Finds the client linked to one branch within one distribution center of a company. The
    ''' result goes into _Cliente_Asociado. False is returned both when no link exists and when the
    ''' query fails. Only the failure case writes _MsgError, so the two can be told apart by the
    ''' message.
    ''' </summary>
    Public Function Consultar_Cliente_x_Cedi(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Clear()
            Q.Selected(New TField("A", "Cliente_Id"))

            Q.From(New TFrom("Sucursal_x_Cedi", "A", True))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))

            If Q.Open() Then
                If Q.RowCount > 0 Then
                    ' Only the first row is used; if several clients match, the rest are ignored.
                    _Cliente_Asociado = CInt(Q.Data.Rows(0)("Cliente_Id"))
                    Return True
                Else
                    ' With no link, _Cliente_Asociado is reset to 0 rather than keeping the value
                    ' from a previous call.
                    _Cliente_Asociado = 0
                    Return False
                End If
            Else
                Save_Msg(Me, Q.MSG_Error, "Consultar_Cliente_x_Cedi")
                _Cliente_Asociado = 0
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects the chain id of each branch in pSucursales, passed as an IN set, into the
    ''' comma-separated _Cadenas. Duplicates are kept: branches 1 and 2 both on chain 10 give
    ''' "10,10".
    ''' </summary>
    Public Function Lista_Cadenas_Asociadas_Sucursales(ByVal pEmp_Id As Integer, ByVal pSucursales As String) As Boolean
        Try
            ' Clearing first means a failed or empty lookup leaves _Cadenas empty, since both
            ' throw before the loop adds anything.
            _Cadenas = ""
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("Cadena_Id"))

            Q.From(New TFrom("Sucursal", True))

            Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Q.Where(New TField("Suc_Id"), OperadoresFiltros.En, New TConjunto(pSucursales))

            If Q.Open() Then
                If Q.RowCount > 0 Then
                    For Each Fila As DataRow In Q.Data.Rows
                        ' A comma goes before every id except the first, so rows 3, 7 and 9
                        ' produce "3,7,9".
                        If _Cadenas <> "" Then
                            _Cadenas &= "," & Fila("Cadena_Id")
                        Else
                            _Cadenas &= Fila("Cadena_Id")
                        End If
                    Next
                Else
                    ' An empty result is treated as an error, so callers get False together with
                    ' this message.
                    Throw New Exception("No hay cadenas asociadas.")
                End If
            Else
                Throw New Exception(Q.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "CxC"

    ''' <summary>
    ''' Lists the branches the user pUsuario_Id may access, with company name, address, e-mail and
    ''' phone. Two filters are optional: a name pattern and a list of company-branch pairs.
    ''' </summary>
    Public Function Tesoreria_Sucursal_List(ByVal pUsuario_Id As Integer, ByVal pSucursales As String, ByVal pFiltro As String) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("B", "Emp_ID"))
            Q1.Selected(New TField("A", "Emp_Nombre"))
            Q1.Selected(New TField("B", "Suc_ID"))
            Q1.Selected(New TField("B", "Suc_Nombre"))
            Q1.Selected(New TField("B", "Suc_Direccion"))
            Q1.Selected(New TField("B", "Suc_Direccion_FE"))
            Q1.Selected(New TField("B", "Suc_EMail"))
            Q1.Selected(New TField("B", "Suc_Telefono"))
            Q1.Selected(New TField("B", "Suc_Fax"))

            Q1.From(New TFrom("Empresa", "A", True))
            Q1.From(New TFrom("Sucursal", "B", True))
            Q1.From(New TFrom("Seg_Sucursal_X_Usuario", "C", True))

            ' Seg_Sucursal_X_Usuario, joined on company and branch below, limits the rows to the
            ' user's own branches.
            Q1.Where(New TField("C", "Usuario_ID"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Q1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

            ' Primero stays True only for the first pair, so WhereOR can tell the opening
            ' alternative from the ones that follow.
            Dim Primero As Boolean = True

            If pFiltro <> String.Empty Then
                ' The name filter uses the Parecido operator and is skipped entirely when pFiltro
                ' is empty.
                Q1.Where(New TField("B", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pFiltro))
            End If

            ' pSucursales holds pairs such as "1-5,2-3". The string is split on commas, then each
            ' item on the hyphen into a company id and a branch id. An item without a hyphen makes
            ' Partes(1) throw, which ends in the catch and returns False.
            If Trim(pSucursales) <> String.Empty Then
                Dim Sucursales() As String
                Dim i As Integer = 0

                Sucursales = pSucursales.Split(","c)

                For i = 0 To Sucursales.Length - 1
                    Dim Item As String = Sucursales(i)
                    Dim Partes() As String = Item.Split("-"c)
                    Dim WEmpresa As New TWhere(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Partes(0)), Nothing)
                    Dim WSucursal As New TWhere(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Partes(1)), Nothing)
                    Q1.WhereOR(WEmpresa, WSucursal, Primero)
                    Primero = False
                Next
            End If

            If Q1.Open() Then
                _Eof = (Q1.RowCount <= 0)
                Clear()

                _Data.Tables.Add(Q1.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q1.MSG_Error, "Lista_Suc_Excluyendo_Actual")

                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the latitude and longitude of each branch the user can access. Parametro_Sucursal is
    ''' joined twice, once as C for the Latitud row and once as D for the Longitud row, so a branch
    ''' missing either parameter is left out.
    ''' </summary>
    Public Function Tesoreria_Localizacion_List(ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Q1.Selected(New TField("A", "Emp_ID"))
            Q1.Selected(New TField("A", "Suc_ID"))
            Q1.Selected(New TField("C", "Parametro_Valor", "Latitud"))
            Q1.Selected(New TField("D", "Parametro_Valor", "Longitud"))

            Q1.From(New TFrom("Sucursal", "A", True))
            Q1.From(New TFrom("Seg_Sucursal_X_Usuario", "B", True))
            Q1.From(New TFrom("Parametro_Sucursal", "C", True))
            Q1.From(New TFrom("Parametro_Sucursal", "D", True))

            Q1.Where(New TField("B", "Usuario_ID"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            Q1.Where(New TField("C", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Latitud"))
            Q1.Where(New TField("D", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Longitud"))

            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))

            Q1.Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TField("B", "Suc_ID"))
            Q1.Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TField("C", "Suc_ID"))
            Q1.Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TField("D", "Suc_ID"))

            If Q1.Open() Then
                _Eof = (Q1.RowCount <= 0)
                Clear()

                _Data.Tables.Add(Q1.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q1.MSG_Error, "Lista_Suc_Excluyendo_Actual")

                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Totals, per branch the user can access, the opening cash amount plus cash and cheque
    ''' payments from Caja_Cierre records opened today or later.
    ''' </summary>
    Public Function Tesoreria_Valores_List(ByVal pUsuario_Id As Integer) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "Emp_Id"))
            Q1.Selected(New TField("A", "Suc_Id"))
            ' The sum is wrapped in TIsNull so a null total is returned as 0 under the alias
            ' Valores.
            Q1.Selected(New TIsNull(New TSum(New TExpOperation(New TExpOperation(New TField("Cierre_Monto_Apertura_Efect"), OperacionExp.Suma, New TField("Cierre_FP_Efectivo")), OperacionExp.Suma, New TField("Cierre_FP_Cheque"))), New TValue(0), "Valores"))


            Q1.From(New TFrom("Sucursal", "A", True))
            Q1.From(New TFrom("Seg_Sucursal_X_Usuario", "B", True))
            Q1.From(New TFrom("Caja_Cierre", "C", True))

            Q1.Where(New TField("B", "Usuario_ID"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))

            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))

            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            ' The year is padded to four digits and the month and day to two each, giving an
            ' eight-digit year-month-day string that is compared with MayorOIgual against
            ' Cierre_Fecha_Apertura.
            Q1.Where(New TField("C", "Cierre_Fecha_Apertura"), OperadoresFiltros.MayorOIgual, New TValue(Format(Today.Year, "0000") + Format(Today.Month, "00") + Format(Today.Day, "00")))

            ' Grouping on company and branch gives one total per branch. A branch with no cash
            ' closing since today has no matching C row, so it does not appear at all.
            Q1.GroupBy("A", "Emp_Id")
            Q1.GroupBy("A", "Suc_Id")

            If Q1.Open() Then
                _Eof = (Q1.RowCount <= 0)
                Clear()

                _Data.Tables.Add(Q1.Data)
                _MsgError = ""

                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Q1.MSG_Error, "Lista_Suc_Excluyendo_Actual")

                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
