' Reads and writes rows of the Marca_Comercial table for one trade brand, using the TInsert,
' TUpdate, TDelete and TQuery builders on _Transaccion.Conexion. Field values travel through the
' Col record. Callers fill it before Insert, Modify, ModifyCedula or Insert_Imagen_Logo, and
' ListKey or ListKey_Principal refill it from the first result row through Record_Load. Lista
' returns a separate list of light records and leaves Col alone. Every method catches its own
' exceptions, logs them with Save_Msg and copies the text into _MsgError. It then returns False,
' or Nothing for Lista, instead of letting the exception escape.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Torverix

''' <summary>
''' _Transaccion, _Data, _Eof, _MsgError, Clear and Save_Msg are not declared here. The overrides
''' below supply only the table-specific SQL and the row-to-record mapping.
''' </summary>
Public Class TMarcaComercial
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The connection is only handed to the base constructor. Every query below is built on
    ''' _Transaccion.Conexion, not on pConexion directly.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Propiedades"
    ''' <summary>
    ''' Created with the object, so Col is not Nothing unless a caller assigns Nothing through the
    ''' setter. The write methods read these fields directly, and Record_Load overwrites them.
    ''' </summary>
    Private _Cols As New TRegMarcaComercial
    Public Property Col() As TRegMarcaComercial
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegMarcaComercial)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Metodos Heredados"

    Public Overrides Function Insert() As Boolean

        Try
            Dim vInsert As New TInsert(_Transaccion.Conexion)
            vInsert.Table = "Marca_Comercial"
            vInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            vInsert.Into("Marca_Nombre", New TValue(_Cols.Nombre))
            vInsert.Into("Marca_Razon_Social", New TValue(_Cols.Razon_Social))
            vInsert.Into("Marca_Identificacion", New TValue(_Cols.Identificacion))
            vInsert.Into("Marca_Direccion", New TValue(_Cols.Direccion))
            vInsert.Into("Marca_Telefono", New TValue(_Cols.Telefono))
            vInsert.Into("Marca_Email", New TValue(_Cols.Email))
            ' Passing a TField instead of a TValue makes the builder emit Getdate() as an SQL
            ' expression. The timestamp therefore comes from the database server, not from the
            ' client clock.
            vInsert.Into("Marca_Fec_Actualizacion", New TField("Getdate()"))
            vInsert.Into("Marca_Permiso_DGI", New TValue(_Cols.Permiso_DGI))

            If vInsert.Execute Then
                Dim vSelect As New TQuery(_Transaccion.Conexion)
                ' @@IDENTITY returns the last identity this connection generated. The value is
                ' copied into _Cols.Id so the caller can go on to set logos or branch links. If
                ' this query fails to open, Id keeps its old value and Insert still returns True.
                vSelect.Selected(New TField("@@IDENTITY"))
                If vSelect.Open Then
                    ' Rows(0) assumes the identity query returned at least one row. The selection
                    ' has no FROM, so it yields a single value.
                    _Cols.Id = vSelect.Data.Rows(0).Item(0)
                End If
                Return True
            Else
                ' The failure is turned into an exception so that it goes through the same Catch
                ' as any other error and is logged the same way.
                Throw New Exception(vInsert.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches the row by Marca_Comercial_Id alone. Emp_Id is neither updated nor filtered here,
    ''' unlike ModifyCedula and Insert_Imagen_Logo, which also filter by Emp_Id. The logo path
    ''' columns are left as they are.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim vUpdate As New TUpdate(_Transaccion.Conexion)
            vUpdate.Table = "Marca_Comercial"
            vUpdate.SetValue("Marca_Nombre", New TValue(_Cols.Nombre))
            vUpdate.SetValue("Marca_Razon_Social", New TValue(_Cols.Razon_Social))
            vUpdate.SetValue("Marca_Identificacion", New TValue(_Cols.Identificacion))
            vUpdate.SetValue("Marca_Direccion", New TValue(_Cols.Direccion))
            vUpdate.SetValue("Marca_Telefono", New TValue(_Cols.Telefono))
            vUpdate.SetValue("Marca_Email", New TValue(_Cols.Email))
            vUpdate.SetValue("Marca_Fec_Actualizacion", New TField("Getdate()"))
            vUpdate.SetValue("Marca_Permiso_DGI", New TValue(_Cols.Permiso_DGI))
            vUpdate.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Not vUpdate.Execute Then
                Throw New Exception(vUpdate.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Id, then records the table name and the removed Id through TBitTablaBorrar on the
    ''' same connection. If that log insert fails, the method returns False even though the delete
    ''' has already executed. A caller seeing False should not assume the row still exists.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)
            Delete.Table = "Marca_Comercial"
            Delete.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Delete.Execute Then
                Dim bit_tabla As New TBitTablaBorrar(_Transaccion.Conexion)
                bit_tabla.Col.Tabla_Nombre = "Marca_Comercial"
                bit_tabla.Col.Consecutivo = _Cols.Id

                If Not bit_tabla.Insert Then Throw New Exception(bit_tabla.MSG_Error)
            Else
                Throw New Exception(Delete.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs both _Cols.Id and _Cols.Emp_Id set beforehand. On a match the row is loaded into _Cols
    ''' and _Eof is False. With no match, _Eof becomes True and _Cols is reset by Initialize, so
    ''' values from an earlier load do not linger. The WHERE fields carry no alias because only one
    ''' table is queried.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Table As New TQuery(_Transaccion.Conexion)
            Table.Selected(New TField("A", "Marca_Comercial_Id"))
            Table.Selected(New TField("A", "Emp_Id"))
            Table.Selected(New TField("A", "Marca_Nombre"))
            Table.Selected(New TField("A", "Marca_Razon_Social"))
            Table.Selected(New TField("A", "Marca_Identificacion"))
            Table.Selected(New TField("A", "Marca_Direccion"))
            Table.Selected(New TField("A", "Marca_Telefono"))
            Table.Selected(New TField("A", "Marca_Email"))
            Table.Selected(New TField("A", "Marca_Logo_Path"))
            Table.Selected(New TField("A", "Marca_Fec_Actualizacion"))
            Table.Selected(New TField("A", "Marca_Permiso_DGI"))
            Table.Selected(New TField("A", "Marca_Logo_Pie_Path"))

            Table.From(New TFrom("Marca_Comercial", "A", True))

            Table.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            Table.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If Table.Open Then
                If Table.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load always reads _Data.Tables(0).Rows(0). Clear runs before this
                    ' result is added so that it is the table Record_Load reads.
                    Me.Clear()
                    _Data.Tables.Add(Table.Data)
                    Record_Load()
                    Return True

                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(Table.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns only Id, Nombre and the two logo paths for the company in Param.Empresa, sorted by
    ''' name. Nothing signals an error, while a query with no matches gives an empty list. A
    ''' TipoFiltro other than the three handled leaves only the company filter.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegMarcaComercial)
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Dim vLista As New List(Of TRegMarcaComercial)

            Table.Selected(New TField("A", "Marca_Comercial_Id", "Id"))
            Table.Selected(New TField("A", "Marca_Nombre", "Nombre"))
            Table.Selected(New TField("A", "Marca_Logo_Path", "Logo"))
            Table.Selected(New TField("A", "Marca_Logo_Pie_Path", "Logo_Pie"))

            Table.From(New TFrom("Marca_Comercial", "A", True))
            Table.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                Table.Where(New TField("A", "Marca_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.ID Then
                Table.Where(New TField("A", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.ID_Nombre Then
                ' Matches against the Id converted to text and joined to the name. For Id 12 and
                ' name Norte the compared text is 12Norte, so one search box can hit either part.
                Table.Where(New TField("convert(varchar,A.Marca_Comercial_Id) + A.Marca_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Table.OrdenBy(New TField("A", "Marca_Nombre"), TipoOrden.Ascendente)

            If Table.Open Then
                ' Rows are read by the aliases given in Selected (Id, Nombre, Logo, Logo_Pie).
                ' Fields of TRegMarcaComercial that are not set here keep whatever values a new
                ' instance starts with.
                vLista = (From A In Table.Data.Rows
                         Select New TRegMarcaComercial With {
                        .Id = A("Id"),
                        .Nombre = A("Nombre"),
                        .Logo_Path = A("Logo"),
                        .Logo_Pie_Path = A("Logo_Pie")
                          }).ToList

            Else
                Throw New Exception(Table.MSG_Error)
            End If

            Return vLista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region

#Region "Metodos Propios"

    '************************************************************************************************
    '       Obtiene la marca comercial principal sobre la sucursal.
    '       Pre: Marca_Principal=1 Y Suc_Id = pSuc_Id. y la empresa
    '************************************************************************************************
    Function ListKey_Principal(ByVal pSuc_Id As Integer) As Boolean
        ' Loads a brand by branch rather than by Id. _Cols.Emp_Id and pSuc_Id are the inputs, and
        ' _Cols.Id is ignored. There is no ORDER BY, so if several brands are flagged principal
        ' for the branch, the row Record_Load keeps is not fixed. Success and empty results set
        ' _Eof, _Data and _Cols exactly as ListKey does.
        Try
            Dim vJoin As New TJoin(TTipoJoin.Inner, "Marca_Comercial_x_Sucursal", "B", True)
            vJoin.Where(New TField("A", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TField("B", "Marca_Comercial_Id"))
            Dim Table As New TQuery(_Transaccion.Conexion)
            Table.Selected(New TField("A", "Marca_Comercial_Id"))
            Table.Selected(New TField("A", "Emp_Id"))
            Table.Selected(New TField("A", "Marca_Nombre"))
            Table.Selected(New TField("A", "Marca_Razon_Social"))
            Table.Selected(New TField("A", "Marca_Identificacion"))
            Table.Selected(New TField("A", "Marca_Direccion"))
            Table.Selected(New TField("A", "Marca_Telefono"))
            Table.Selected(New TField("A", "Marca_Email"))
            Table.Selected(New TField("A", "Marca_Logo_Path"))
            Table.Selected(New TField("A", "Marca_Fec_Actualizacion"))
            Table.Selected(New TField("A", "Marca_Permiso_DGI"))
            Table.Selected(New TField("A", "Marca_Logo_Pie_Path"))

            Table.From(New TFrom("Marca_Comercial", "A", True))
            Table.From(vJoin)

            Table.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Table.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            ' Marca_Principal is compared with the Boolean True, which the builder passes as the
            ' flag value.
            Table.Where(New TField("B", "Marca_Principal"), OperadoresFiltros.Igual, New TValue(True))

            If Table.Open Then
                If Table.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Table.Data)
                    Record_Load()
                    Return True

                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(Table.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Principal")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only Marca_Identificacion, filtered by both Emp_Id and Id. Unlike Modify and
    ''' Insert_Imagen_Logo, it does not refresh Marca_Fec_Actualizacion.
    ''' </summary>
    Public Function ModifyCedula() As Boolean
        Try
            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "Marca_Comercial"
            update.SetValue("Marca_Identificacion", New TValue(_Cols.Identificacion))
            update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            update.Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Not update.Execute Then
                Throw New Exception(update.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ModifyCedula")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Issues an UPDATE on an existing row, so _Cols.Id must already be known, for example after
    ''' Insert. Es_Pie only chooses the target column. The path is always read from _Cols.Logo_Path,
    ''' so a caller setting the footer logo puts its path in Logo_Path, not in Logo_Pie_Path.
    ''' </summary>
    Public Function Insert_Imagen_Logo() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)
            With Update
                .Table = "Marca_Comercial"
                'Caso pie
                If Not _Cols.Es_Pie Then
                    .SetValue("Marca_Logo_Path", New TValue(_Cols.Logo_Path))
                Else
                    .SetValue("Marca_Logo_Pie_Path", New TValue(_Cols.Logo_Path))
                End If
                .SetValue("Marca_Fec_Actualizacion", New TField("", "GetDate()"))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Marca_Comercial_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            End With

            If Not Update.Execute Then
                Throw New Exception(Update.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert_Imagen_Logo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The string "0" is converted implicitly to the Long 0. Ids for this table come from the
    ''' database identity read in Insert.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return "0"
    End Function

    ''' <summary>
    ''' Copies row 0 of the first loaded table into _Cols after Initialize. Any field not read here,
    ''' such as Es_Pie, is reset to what Initialize leaves. The column names must match the Selected
    ''' lists in ListKey and ListKey_Principal. Marca_Fec_Actualizacion is selected there but not
    ''' copied.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        With Me._Cols
            .Initialize()
            Dim _Row As Data.DataRow = _Data.Tables(0).Rows(0)
            .Id = _Row.Item("Marca_Comercial_Id")
            .Emp_Id = _Row.Item("Emp_Id")
            .Nombre = _Row.Item("Marca_Nombre")
            .Razon_Social = _Row.Item("Marca_Razon_Social")
            .Identificacion = _Row.Item("Marca_Identificacion")
            .Direccion = _Row.Item("Marca_Direccion")
            .Telefono = _Row.Item("Marca_Telefono")
            .Email = _Row.Item("Marca_Email")
            .Logo_Path = _Row.Item("Marca_Logo_Path")
            .Permiso_DGI = _Row.Item("Marca_Permiso_DGI")
            .Logo_Pie_Path = _Row.Item("Marca_Logo_Pie_Path")
            _Row = Nothing
        End With
    End Sub

#End Region

End Class
