' Reads and writes the rows that link an article to a supplier in the Articulo_x_Proveedor table,
' using the query builders TInsert, TUpdate, TDelete and TQuery on the connection of the inherited
' _Transaccion. The shared _Cols register carries the record: callers fill its Emp_Id, Articulo_Id
' and Prov_Id key before Modify, Remove, ListKey or ListProveedorPrincipal, and those methods
' filter by it. Reads that keep their rows call Clear, put the result table into the inherited
' _Data set and set _Eof. Failures return False, or Nothing for Lista, and leave the text in
' _MsgError. Modify is the only method that opens, commits and rolls back a transaction itself.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TArticuloXProveedor
    Inherits TManagerTable

#Region " ATRIBUTOS "

    ''' <summary>
    ''' The one record shared by every method. Its three key fields feed the filters, and ListKey,
    ''' List and ListProveedorPrincipal reset or overwrite it. Replacing it through Col changes what
    ''' later calls act on.
    ''' </summary>
    Private _Cols As TRegArticuloXProveedor
    Private _Codigo_Hijo As String = ""
#End Region

#Region " CONSTRUCTOR "

    ''' <summary>
    ''' Creates an empty register at once, so methods can read _Cols right after construction
    ''' without a Col assignment.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegArticuloXProveedor
    End Sub

#End Region

#Region " PROPIEDADES "


    ''' <summary>
    ''' The setter swaps in the caller's object, so later key filters and loads use that instance.
    ''' </summary>
    Public Property Col() As TRegArticuloXProveedor
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegArticuloXProveedor)
            _Cols = value
        End Set

    End Property
#End Region

#Region " METODOS "

    ''' <summary>
    ''' Writes one full link row, key included, with no transaction of its own. On failure it logs
    ''' through Save_Msg with "Insert" as the source, copies the message to _MsgError and returns
    ''' False. Exceptions end the same way.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            'Definir la sentencia 
            Dim LInst As New TInsert(_Transaccion.Conexion)

            'Agregar los campos 
            LInst.Table = "Articulo_x_Proveedor"
            LInst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            LInst.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            LInst.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            LInst.Into("Prov_Parte", New TValue(_Cols.Parte))
            LInst.Into("Prov_Principal", New TValue(_Cols.Principal))
            LInst.Into("Prov_costo", New TValue(_Cols.costo))
            LInst.Into("Prov_Desc_Financiero", New TValue(_Cols.Desc_Financiero))
            LInst.Into("Prov_Desc_Comercial", New TValue(_Cols.Desc_Comercial))
            LInst.Into("Prov_Disponible", New TValue(_Cols.Disponible))
            LInst.Into("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            LInst.Into("Prov_Impuesto_Especifico", New TValue(_Cols.Impuesto_Especifico))
            LInst.Into("Prov_Monto_Estiba", New TValue(_Cols.Monto_Estiba))
            LInst.Into("Prov_Bonificacion_Monto", New TValue(_Cols.Monto_Bonificacion))
            LInst.Into("Prov_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
            ' The update date is not taken from _Cols. It is stamped from the local clock at the
            ' moment the statement is built.
            LInst.Into("Prov_Fec_Actualizacion", New TValue(Now))

            'Ejecutar la sentencia SQL
            If LInst.Execute() Then
                Return True
            Else
                Save_Msg(Me, LInst.MSG_Error, "Insert")
                _MsgError = LInst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates only the non-key columns of the row picked by Emp_Id, Articulo_Id and Prov_Id, so a
    ''' key change cannot be made here. It then runs Salvar_Descuentos inside the same transaction.
    ''' Any failure reaches the Catch, which logs, keeps the message and rolls back.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            'Abrir Transaccion
            _Transaccion.BeginTransaction()

            'Definir la sentencia 
            Dim LInst As New TUpdate(_Transaccion.Conexion)

            'Agregar los campos 
            LInst.Table = "Articulo_x_Proveedor"
            LInst.SetValue("Prov_Parte", New TValue(_Cols.Parte))
            LInst.SetValue("Prov_Principal", New TValue(_Cols.Principal))
            LInst.SetValue("Prov_costo", New TValue(_Cols.costo))
            LInst.SetValue("Prov_Desc_Financiero", New TValue(_Cols.Desc_Financiero))
            LInst.SetValue("Prov_Desc_Comercial", New TValue(_Cols.Desc_Comercial))
            LInst.SetValue("Prov_Disponible", New TValue(_Cols.Disponible))
            LInst.SetValue("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            LInst.SetValue("Prov_Impuesto_Especifico", New TValue(_Cols.Impuesto_Especifico))
            LInst.SetValue("Prov_Monto_Estiba", New TValue(_Cols.Monto_Estiba))
            LInst.SetValue("Prov_Bonificacion_Monto", New TValue(_Cols.Monto_Bonificacion))
            LInst.SetValue("Prov_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
            LInst.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
            ' The key values only filter the row. None of the three key columns appears in a
            ' SetValue.
            LInst.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LInst.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            LInst.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            'Ejecutar la sentencia SQL
            If Not LInst.Execute() Then
                ' A failed update is turned into an exception so control reaches the single
                ' rollback path in the Catch, not a plain return.
                Throw New Exception(LInst.MSG_Error)
            End If

            'Guardar Descuentos 
            If Not Salvar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            'Cerrar la transacCcion
            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the three key fields of _Cols with no transaction of its own. Failures are logged
    ''' with "Remove" as the source and returned as False.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            'Definir la sentencia 
            Dim LInst As New TDelete(_Transaccion.Conexion)

            'Agregar los campos 
            LInst.Table = "Articulo_x_Proveedor"

            LInst.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LInst.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            LInst.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            'Ejecutar la sentencia SQL
            If LInst.Execute() Then
                Return True
            Else
                Save_Msg(Me, LInst.MSG_Error, "Remove")
                _MsgError = LInst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one link row by its full key. Every stored column except Prov_Fec_Actualizacion is
    ''' selected. When rows come back, the result replaces _Data and Record_Load is called.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            'Definir la sentencia 
            Dim LSel As New TQuery(_Transaccion.Conexion)

            'Agregar los campos 
            LSel.Selected(New TField("A", "Emp_Id"))
            LSel.Selected(New TField("A", "Articulo_Id"))
            LSel.Selected(New TField("A", "Prov_Id"))

            LSel.Selected(New TField("A", "Prov_Parte"))
            LSel.Selected(New TField("A", "Prov_Principal"))
            LSel.Selected(New TField("A", "Prov_costo"))
            LSel.Selected(New TField("A", "Prov_Desc_Financiero"))
            LSel.Selected(New TField("A", "Prov_Desc_Comercial"))
            LSel.Selected(New TField("A", "Prov_Disponible"))
            LSel.Selected(New TField("A", "Prov_Factor_Empaque"))
            LSel.Selected(New TField("A", "Prov_Impuesto_Especifico"))
            LSel.Selected(New TField("A", "Prov_Monto_Estiba"))
            LSel.Selected(New TField("A", "Prov_Bonificacion_Monto"))
            LSel.Selected(New TField("A", "Prov_Precio_Maximo"))

            LSel.From(New TFrom("Articulo_x_Proveedor", "A", True))

            LSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            LSel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            LSel.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            'Ejecutar la sentencia SQL
            If LSel.Open Then
                ' The zero-row case returns False. It also resets _Cols through Initialize, so the
                ' key the caller set is lost and must be filled again before the next keyed call.
                If LSel.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(LSel.Data)

                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, LSel.MSG_Error, "ListKey")
                _MsgError = LSel.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the articles of one supplier by joining the link table with Articulo_Info on company
    ''' and article. Param.Empresa and Param.Proveedor pick the supplier, and TipoFiltro optionally
    ''' narrows the result.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            'Definir la sentencia 
            Dim LSel As New TQuery(_Transaccion.Conexion)

            'Agregar los campos 
            LSel.Selected(New TField("A", "Articulo_Id", "Id"))
            LSel.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            LSel.Selected(New TField("A", "Prov_Parte", "Parte"))
            LSel.Selected(New TField("A", "Prov_Factor_Empaque", "Factor"))

            LSel.From(New TFrom("Articulo_x_Proveedor", "A", True))
            LSel.From(New TFrom("Articulo_Info", "B", True))

            LSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            LSel.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            LSel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            LSel.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' Valor filters by one article id and PalabraClave by a name pattern. Any other
            ' TipoFiltro adds no filter and returns all of the supplier's articles.
            If Param.TipoFiltro = TParam.Valor Then
                ' The id compared here is the result of Determina_Equivalente for the company and
                ' article, not Param.Articulo itself.
                LSel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.PalabraClave Then
                LSel.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            'Ejecutar la sentencia SQL
            If LSel.Open Then
                ' Unlike ListKey, an empty result still returns True. Callers must test _Eof,
                ' which becomes True when RowCount is 0.
                _Eof = LSel.RowCount <= 0
                Clear()
                _Data.Tables.Add(LSel.Data)

                _MsgError = ""

                ' The register is reset after every successful list, so keys set before List do
                ' not survive it.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, LSel.MSG_Error, "List")
                _MsgError = LSel.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks for another supplier of the same company and article whose Prov_Principal equals 1,
    ''' leaving out the supplier now in _Cols.Prov_Id. On success _Cols.Prov_Id is replaced with the
    ''' found supplier.
    ''' </summary>
    Public Function ListProveedorPrincipal() As Boolean
        Try
            'Definir la sentencia 
            Dim LSel As New TQuery(_Transaccion.Conexion)

            'Agregar los campos 
            LSel.Selected(New TField("A", "Prov_Id"))

            LSel.From(New TFrom("Articulo_x_Proveedor", "A", True))

            LSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Only rows whose flag equals 1 count as principal.
            LSel.Where(New TField("A", "Prov_Principal"), OperadoresFiltros.Igual, New TValue(1))
            LSel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            LSel.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Prov_Id))

            'Ejecutar la sentencia SQL
            If LSel.Open Then
                If LSel.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(LSel.Data)

                    ' Each row overwrites Prov_Id, so the last row read wins. For example, with
                    ' Prov_Id 5 and rows for suppliers 3 then 7, _Cols.Prov_Id ends as 7.
                    For Each row As DataRow In LSel.Data.Rows
                        _Cols.Prov_Id = row("Prov_Id")
                    Next
                    Return True
                Else
                    ' When no other principal exists, Initialize clears the whole register, key
                    ' included, and False is returned.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, LSel.MSG_Error, "ListKey")
                _MsgError = LSel.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the supplier's articles as new register objects and leaves _Data, _Eof and _Cols
    ''' untouched. It adds the cost column to what List selects. An empty result gives an empty
    ''' list, while any failure gives Nothing with only _MsgError set and no Save_Msg call.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegArticuloXProveedor)

        Try
            'Definir la sentencia 
            Dim LSel As New TQuery(_Transaccion.Conexion)

            Dim _Lista As New List(Of TRegArticuloXProveedor)
            'Agregar los campos
            LSel.Selected(New TField("A", "Articulo_Id", "Id"))
            LSel.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            LSel.Selected(New TField("A", "Prov_Parte", "Parte"))
            LSel.Selected(New TField("A", "Prov_Factor_Empaque", "Factor"))
            LSel.Selected(New TField("A", "Prov_costo", "Costo"))

            LSel.From(New TFrom("Articulo_x_Proveedor", "A", True))
            LSel.From(New TFrom("Articulo_Info", "B", True))

            LSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            LSel.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            LSel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            LSel.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' Both pattern filters use Param.Nombre and are added with WhereOR, so one search text
            ' can match either the article id or the article name.
            LSel.WhereOR(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            LSel.WhereOR(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            'Ejecutar la sentencia SQL
            If LSel.Open Then

                ' Each property is read by the alias given in Selected. Renaming an alias there
                ' without changing it here makes the row lookup throw, and the Catch then returns
                ' Nothing.
                _Lista = (From A In LSel.Data.Rows
                          Select New TRegArticuloXProveedor With {
                                    .Articulo_Id = A("Id"),
                                    .Articulo_Nombre = A("Nombre"),
                                    .Parte = A("Parte"),
                                    .Factor_Empaque = A("Factor"),
                                    .costo = A("Costo")
                                    }).ToList
            Else
                ' Throwing sends a failed query to the Catch, which records the message and
                ' returns Nothing instead of an empty list.
                Throw New Exception(LSel.MSG_Error)
            End If

            Return _Lista

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region

End Class
