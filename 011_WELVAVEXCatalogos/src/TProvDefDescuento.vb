' Manages the Prov_Def_Descuentos table of discount definitions kept per company. Insert, Modify
' and Remove write the record held in _Cols, and ListKey reads one record by its Emp_Id and
' DefDesc_Id key back into _Cols through Record_Load. List and Lista search a company's
' definitions, optionally narrowed by id or name: the first keeps the rows as a table in _Data and
' the second returns typed objects. The Lista_* functions join the definitions with the
' per-article, per-provider and per-agency detail tables and add the result to Data. All of them
' run on _Transaccion.Conexion and report failure through _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports System.Data.SqlClient


''' <summary>
''' _Transaccion, _Data, _Eof and _MsgError are not declared here; they are shared state that every
''' method below reads or sets.
''' </summary>
Public Class TProvDefDescuento : Inherits TManagerTable

    ''' <summary>
    ''' The current record. The write methods take their values from it, ListKey fills it, and List
    ''' and a failed ListKey reset it, so callers set its fields before calling Insert, Modify or
    ''' Remove.
    ''' </summary>
    Dim _Cols As New TRegProvDefDescuento

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegProvDefDescuento
        Get
            Return (_Cols)
        End Get
        Set(ByVal value As TRegProvDefDescuento)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The new id is computed first because GetNext_Identity filters on _Cols.Emp_Id, so Emp_Id
    ''' must already be set. The id is stored back in _Cols, so the caller can read it after a
    ''' successful insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            Dim Tabla As New TInsert(_Transaccion.Conexion)

            ' Example: if the highest DefDesc_Id for this company is 7, the record gets 8; for a
            ' company with no rows it gets 1. A failed lookup throws and ends in the Catch below.
            _Cols.DefDesc_Id = CInt(GetNext_Identity())

            Tabla.Table = "Prov_Def_Descuentos"
            Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Tabla.Into("DefDesc_Id", New TValue(_Cols.DefDesc_Id))
            Tabla.Into("DefDesc_Nombre", New TValue(_Cols.Nombre))
            Tabla.Into("DefDesc_Aplica_Fecha", New TValue(_Cols.Aplica_Fecha))
            Tabla.Into("DefDesc_Aplica_Precio", New TValue(_Cols.Aplica_Precio))
            ' The update stamp is the local clock of this process at call time.
            Tabla.Into("DefDesc_Fec_Actualizacion", New TValue(Now))

            If Tabla.Execute Then
                Return True
            Else
                ' Keeps the builder's own error text, so the caller sees a reason and not just a
                ' False result.
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Updates the name, both Aplica flags and the stamp for the row matching _Cols' Emp_Id and
    ''' DefDesc_Id. The key columns appear only in the Where, so this call never changes them.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim Tabla As New TUpdate(_Transaccion.Conexion)

            Tabla.Table = "Prov_Def_Descuentos"
            Tabla.SetValue("DefDesc_Nombre", New TValue(_Cols.Nombre))
            Tabla.SetValue("DefDesc_Aplica_Fecha", New TValue(_Cols.Aplica_Fecha))
            Tabla.SetValue("DefDesc_Aplica_Precio", New TValue(_Cols.Aplica_Precio))
            Tabla.SetValue("DefDesc_Fec_Actualizacion", New TValue(Now))

            ' Both key columns are filtered because DefDesc_Id is numbered per company (see
            ' GetNext_Identity), so on its own it does not identify a row.
            Tabla.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("DefDesc_Id"), , New TValue(_Cols.DefDesc_Id))

            If Tabla.Execute Then
                Return True
            Else
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Deletes by the same two-column key as Modify; only Emp_Id and DefDesc_Id of _Cols need to be
    ''' set.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            Dim Tabla As New TDelete(_Transaccion.Conexion)

            Tabla.Table = "Prov_Def_Descuentos"
            Tabla.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("DefDesc_Id"), , New TValue(_Cols.DefDesc_Id))

            If Tabla.Execute Then
                Return True
            Else
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Loads one definition by key into _Cols. The columns are selected under their raw names,
    ''' without aliases, because Record_Load reads them by those names.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "DefDesc_Id"))
            Consulta.Selected(New TField("A", "DefDesc_Nombre"))
            Consulta.Selected(New TField("A", "DefDesc_Aplica_Fecha"))
            Consulta.Selected(New TField("A", "DefDesc_Aplica_Precio"))
            Consulta.From(New TFrom("Prov_Def_Descuentos", "A", True))
            Consulta.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("A", "DefDesc_Id"), , New TValue(_Cols.DefDesc_Id))

            If Consulta.Open Then
                ' Record_Load reads the first row of table 0 of _Data. It is therefore called only
                ' after this result has been added and only when a row exists.
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()
                    Return True
                Else
                    ' On no match the call returns False with _Eof set and _Cols reset, so values
                    ' from an earlier record are not left behind.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Searches by company and returns True even when nothing matches, so callers test _Eof for an
    ''' empty result. The columns are aliased Id and Nombre, so Record_Load cannot read these rows;
    ''' _Cols is reset instead of loaded.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "DefDesc_Id", "Id"))
            Consulta.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))
            Consulta.From(New TFrom("Prov_Def_Descuentos", "A", True))

            Consulta.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))

            ' Id filters on the exact DefDesc_Id, and Nombre filters on the name with the Parecido
            ' operator. Any other TipoFiltro leaves only the company filter, which returns every
            ' definition of that company.
            If Param.TipoFiltro = TParam.Id Then
                Consulta.Where(New TField("A", "DefDesc_Id"), , New TValue(Param.Id))

            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "DefDesc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Consulta.Open Then
                ' Example: zero rows set _Eof to True while the function still returns True.
                _Eof = Consulta.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(Consulta.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                _MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Runs the same query and filters as List, but projects the rows into new TRegProvDefDescuento
    ''' objects; only DefDesc_Id and Nombre are set from the query. _Data and _Cols are untouched.
    ''' Returns an empty list when no rows match and Nothing on any failure, with the reason in
    ''' _MsgError.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegProvDefDescuento)

        Try

            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Dim vLista As New List(Of TRegProvDefDescuento)


            Consulta.Selected(New TField("A", "DefDesc_Id", "Id"))
            Consulta.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))

            Consulta.From(New TFrom("Prov_Def_Descuentos", "A", True))

            Consulta.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Id Then
                Consulta.Where(New TField("A", "DefDesc_Id"), , New TValue(Param.Id))

            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "DefDesc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Consulta.Open Then
                vLista = (From A In Consulta.Data.Rows Select New TRegProvDefDescuento With {
                            .DefDesc_Id = A("Id"), _
                            .Nombre = A("Nombre") _
                            }).ToList
            Else
                ' Throwing sends a failed Open through the same Catch, which turns it into a
                ' Nothing result.
                Throw New Exception(Consulta.MSG_Error)
            End If

            Return vLista

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the discounts that apply to one article of a provider at one agency. Each row carries
    ''' its percentage, the amount that percentage yields on pMonto_Unidad, its calculation order
    ''' and type, and whether tax applies. Definitions with DefDesc_Aplica_Fecha = 1 are included
    ''' only when the current time lies inside their detail date range; those with 0 are included
    ''' regardless of dates. The two sets are combined by a TUnion.
    ''' </summary>
    Function Lista_AXP_X_Fechas(pEmp_Id As Integer, pProv_Id As Integer, _
                                pAgencia_Id As Integer, pArticulo_Id As String, _
                                pMonto_Unidad As Double) As Boolean

        ' Stays 1 when the provider has no calculation row of type S, or when that row's
        ' Calculo_Aplica_Impuesto is null.
        Dim vAplica_Impuesto As Integer = 1
        'Traer el valor por defecto para aplicar IMpuesto
        Try

            Dim Union = New TUnion(_Transaccion.Conexion)

            ' This query object is used twice: first to read the provider's calculation settings,
            ' then, after Clear, rebuilt as the first branch of the union.
            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("Calculo_Tipo"))
            Consulta.Selected(New TField("Calculo_Aplica_Impuesto"))
            Consulta.From(New TFrom("Proveedor_Descuento_Calculo", True))

            Consulta.Where(New TField("Emp_Id"), , New TValue(pEmp_Id))
            Consulta.Where(New TField("Prov_Id"), , New TValue(pProv_Id))

            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    ' Only the first row with Calculo_Tipo 'S' is used, because Exit For stops
                    ' after it. A True value gives 1 and a False value gives 0.
                    For Each _Row As DataRow In _
                    Consulta.Data.Select("Calculo_Tipo = 'S'")
                        If Not IsDBNull(_Row("Calculo_Aplica_Impuesto")) Then vAplica_Impuesto = IIf(CBool(_Row("Calculo_Aplica_Impuesto")), 1, 0)
                        Exit For
                    Next
                End If
            Else
                Throw New Exception(Consulta.MSG_Error)
            End If

            ' A null percentage comes back as 0.
            Dim Cal_Porce = New TIsNull(New TField("B", "Detalle_Porcentaje"), _
                                      New TValue(0), "Detalle_Porcentaje")

            ' The unit amount is divided by 100 here and sent as a constant, which the database
            ' multiplies by the percentage. Example: pMonto_Unidad 250 and a 10 percent detail
            ' give 2.5 * 10 = 25; a null percentage makes the product null, which the ISNULL below
            ' turns into 0.
            Dim Cal_Monto = New TExpOperation(New TValue(pMonto_Unidad / 100), _
                                    OperacionExp.Mult, _
                                    New TField("B", "Detalle_Porcentaje"), "Detalle_Monto")

            'Definicion del primer join en la consulta
            Dim BJoin As New TJoin(TTipoJoin.Inner, "Articulo_Prov_Agencia_Descuento", "B", True)
            BJoin.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            BJoin.Where(New TField("B", "DefDesc_Id"), , New TField("A", "DefDesc_Id"))
            BJoin.Where(New TField("B", "Prov_Id"), , New TValue(pProv_Id))
            BJoin.Where(New TField("B", "Agencia_Id"), , New TValue(pAgencia_Id))
            BJoin.Where(New TField("B", "Articulo_Id"), , New TValue(pArticulo_Id))
            ' Together with the next line, this bounds the current time between the detail's
            ' initial and final dates, both inclusive. The date check exists only in this branch.
            BJoin.Where(New TField("B", "Detalle_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now))
            BJoin.Where(New TField("B", "Detalle_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))

            'Definicion del segundo join en la consulta
            Dim CJoin As New TJoin(TTipoJoin.Inner, "Proveedor_Descuento_Calculo", "C", True)
            ' Because CJoin is an inner join, a definition appears only if a
            ' Proveedor_Descuento_Calculo row exists for this provider and this definition. The
            ' second query reuses the same join object.
            CJoin.Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
            CJoin.Where(New TField("C", "DefDesc_Id"), , New TField("A", "DefDesc_Id"))
            CJoin.Where(New TField("C", "Prov_Id"), , New TValue(pProv_Id))

            ' vAplica_Impuesto must be settled before this point, because its value is written
            ' into the CASE text below.
            Consulta.Clear()

            ' Both union branches select the same columns in the same order with the same casts,
            ' so a change to one list must be made to the other.
            Consulta.Selected(New TCast(New TValue(0, "Emp_Id"), TypeField.Int, "Emp_Id"))
            Consulta.Selected(New TCast(New TValue(0, "Suc_Id"), TypeField.Int, "Suc_Id"))
            Consulta.Selected(New TValue(0, "Orden_Id"))
            Consulta.Selected(New TCast(New TValue(0, "Detalle_Id"), TypeField.Int, "Detalle_Id"))
            Consulta.Selected(New TValue(pArticulo_Id, "Articulo_Id"))
            Consulta.Selected(New TField("A", "DefDesc_Id", "Id"))
            Consulta.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))
            Consulta.Selected(Cal_Porce)

            Consulta.Selected(New TCast(New TIsNull(Cal_Monto, New TValue(0)), TypeField.Float, "Detalle_Monto"))
            Consulta.Selected(New TCast(New TIsNull(New TField("C", "Calculo_Orden"), New TValue(1)), TypeField.Int, "Calculo_Orden"))
            Consulta.Selected(New TCast(New TIsNull(New TField("C", "Calculo_Tipo"), New TValue("S")), TypeField.Varchar, "Calculo_Tipo"))
            ' The provider default is used only for type S. Example: with vAplica_Impuesto 0, a
            ' type S row with a null Calculo_Aplica_Impuesto yields 0, while a row of any other
            ' type with a null value yields 1.
            Consulta.Selected(New TCast(New TField("", "case when isnull(C.Calculo_Tipo,'S') = 'S' then isnull(Calculo_Aplica_Impuesto," & vAplica_Impuesto & ") else isnull(Calculo_Aplica_Impuesto,1) end"), _
                                        TypeField.Bit, "Calculo_Aplica_Impuesto"))
            Consulta.Selected(New TCast(New TValue(0), TypeField.Float, "Detalle_Costo_Bruto_Calculo"))
            Consulta.Selected(New TCast(New TValue(0), TypeField.Float, "Detalle_Impuesto_Calculo"))

            Consulta.From(New TFrom("Prov_Def_Descuentos", "A", True))
            Consulta.From(BJoin)
            Consulta.From(CJoin)

            Consulta.Where(New TField("A", "Emp_Id"), , New TValue(pEmp_Id))
            ' First branch: definitions whose dates must be checked.
            Consulta.Where(New TField("A", "DefDesc_Aplica_Fecha"), , New TValue(1))

            ' These expressions and BJoin2 repeat the first branch's; BJoin2 has no date
            ' conditions.
            Dim Cal_Porce2 = New TIsNull(New TField("B", "Detalle_Porcentaje"), _
                                      New TValue(0), "Detalle_Porcentaje")

            Dim Cal_Monto2 = New TExpOperation(New TValue(pMonto_Unidad / 100), _
                                    OperacionExp.Mult, _
                                    New TField("B", "Detalle_Porcentaje"), "Detalle_Monto")

            'Definicion del primer join en la consulta
            Dim BJoin2 As New TJoin(TTipoJoin.Inner, "Articulo_Prov_Agencia_Descuento", "B", True)
            BJoin2.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            BJoin2.Where(New TField("B", "DefDesc_Id"), , New TField("A", "DefDesc_Id"))
            BJoin2.Where(New TField("B", "Prov_Id"), , New TValue(pProv_Id))
            BJoin2.Where(New TField("B", "Agencia_Id"), , New TValue(pAgencia_Id))
            BJoin2.Where(New TField("B", "Articulo_Id"), , New TValue(pArticulo_Id))

            Dim Consulta2 = New TQuery(_Transaccion.Conexion)

            Consulta2.Selected(New TCast(New TValue(0, "Emp_Id"), TypeField.Int, "Emp_Id"))
            Consulta2.Selected(New TCast(New TValue(0, "Suc_Id"), TypeField.Int, "Suc_Id"))
            Consulta2.Selected(New TValue(0, "Orden_Id"))
            Consulta2.Selected(New TCast(New TValue(0, "Detalle_Id"), TypeField.Int, "Detalle_Id"))
            Consulta2.Selected(New TValue(pArticulo_Id, "Articulo_Id"))
            Consulta2.Selected(New TField("A", "DefDesc_Id", "Id"))
            Consulta2.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))
            Consulta2.Selected(Cal_Porce2)
            Consulta2.Selected(New TCast(New TIsNull(Cal_Monto2, New TValue(0)), TypeField.Float, "Detalle_Monto"))
            Consulta2.Selected(New TCast(New TIsNull(New TField("C", "Calculo_Orden"), New TValue(1)), TypeField.Int, "Calculo_Orden"))
            Consulta2.Selected(New TCast(New TIsNull(New TField("C", "Calculo_Tipo"), New TValue("S")), TypeField.Varchar, "Calculo_Tipo"))
            Consulta2.Selected(New TCast(New TField("", "case when isnull(C.Calculo_Tipo,'S') = 'S' then isnull(Calculo_Aplica_Impuesto," & vAplica_Impuesto & ") else isnull(Calculo_Aplica_Impuesto,1) end"), _
                                        TypeField.Bit, "Calculo_Aplica_Impuesto"))
            Consulta2.Selected(New TCast(New TValue(0), TypeField.Float, "Detalle_Costo_Bruto_Calculo"))
            Consulta2.Selected(New TCast(New TValue(0), TypeField.Float, "Detalle_Impuesto_Calculo"))

            Consulta2.From(New TFrom("Prov_Def_Descuentos", "A", True))
            Consulta2.From(BJoin2)
            Consulta2.From(CJoin)

            Consulta2.Where(New TField("A", "Emp_Id"), , New TValue(pEmp_Id))
            ' Second branch: definitions that apply without a date check.
            Consulta2.Where(New TField("A", "DefDesc_Aplica_Fecha"), , New TValue(0))

            ' The date-checked branch is added first.
            Union.AddSql(Consulta)
            Union.AddSql(Consulta2)

            If Union.Open Then
                ' The result is added as a further table of Data without a call to Clear, so any
                ' tables added earlier stay alongside it.
                Me.Data.Tables.Add(Union.Data)
                Return True
            Else
                _MsgError = Union.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the company's definitions that have a provider-level detail row in
    ''' Articulo_Prov_Descuento for this article, with percentage and date range. Missing values
    ''' fall back to 0 percent, a start of now and an end 30 days from now, both computed when the
    ''' call is made.
    ''' </summary>
    Function Lista_Articulo_x_Proveedor(pEmp_Id As Integer, pProv_Id As Integer, _
                                        pArticulo_Id As String) As Boolean

        Try

            Dim Porcentaje = New TIsNull(New TField("B", "Detalle_Porcentaje"), _
                                      New TValue(0), "Porcentaje")

            Dim Inicio = New TIsNull(New TField("B", "Detalle_Fecha_Inicial"), _
                                   New TValue(Now), "Inicio")

            ' Example: with both detail dates null, Inicio is the moment of the call and Fin is
            ' the same time 30 days later.
            Dim Final = New TIsNull(New TField("B", "Detalle_Fecha_Final"), _
                                  New TValue(Now.AddDays(30)), "Fin")

            'Definicion del join en la consulta
            Dim BJoin As New TJoin(TTipoJoin.Inner, "Articulo_Prov_Descuento", "B", True)
            BJoin.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            BJoin.Where(New TField("B", "DefDesc_Id"), , New TField("A", "DefDesc_Id"))
            BJoin.Where(New TField("B", "Prov_Id"), , New TValue(pProv_Id))
            BJoin.Where(New TField("B", "Articulo_Id"), , New TValue(pArticulo_Id))

            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "DefDesc_Id", "Id"))
            Consulta.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "DefDesc_Aplica_Fecha", "Aplica_Fecha"))
            Consulta.Selected(Porcentaje)
            Consulta.Selected(Inicio)
            Consulta.Selected(Final)

            Consulta.From(New TFrom("Prov_Def_Descuentos", "A", True))
            Consulta.From(BJoin)

            Consulta.Where(New TField("A", "Emp_Id"), , New TValue(pEmp_Id))

            If Consulta.Open Then
                ' Added to Data without a call to Clear, as in the other Lista_* functions.
                Me.Data.Tables.Add(Consulta.Data)
                Return True
            Else
                _MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Works like Lista_Articulo_x_Proveedor but reads Articulo_Prov_Agencia_Descuento and also
    ''' filters by pAgencia_Id. Unlike Lista_AXP_X_Fechas, it applies no date filter and reads no
    ''' calculation settings.
    ''' </summary>
    Function Lista_Articulo_x_Agencia_Proveedor(pEmp_Id As Integer, pProv_Id As Integer, _
                                                pAgencia_Id As Integer, pArticulo_Id As String) As Boolean

        Try

            Dim Porcentaje = New TIsNull(New TField("B", "Detalle_Porcentaje"), _
                                      New TValue(0), "Porcentaje")

            Dim Inicio = New TIsNull(New TField("B", "Detalle_Fecha_Inicial"), _
                                   New TValue(Now), "Inicio")

            Dim Final = New TIsNull(New TField("B", "Detalle_Fecha_Final"), _
                                  New TValue(Now.AddDays(30)), "Fin")

            'Definicion del join en la consulta
            Dim BJoin As New TJoin(TTipoJoin.Inner, "Articulo_Prov_Agencia_Descuento", "B", True)
            BJoin.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            BJoin.Where(New TField("B", "DefDesc_Id"), , New TField("A", "DefDesc_Id"))
            BJoin.Where(New TField("B", "Prov_Id"), , New TValue(pProv_Id))
            BJoin.Where(New TField("B", "Agencia_Id"), , New TValue(pAgencia_Id))
            BJoin.Where(New TField("B", "Articulo_Id"), , New TValue(pArticulo_Id))

            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "DefDesc_Id", "Id"))
            Consulta.Selected(New TField("A", "DefDesc_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "DefDesc_Aplica_Fecha", "Aplica_Fecha"))
            Consulta.Selected(Porcentaje)
            Consulta.Selected(Inicio)
            Consulta.Selected(Final)

            Consulta.From(New TFrom("Prov_Def_Descuentos", "A", True))
            Consulta.From(BJoin)

            Consulta.Where(New TField("A", "Emp_Id"), , New TValue(pEmp_Id))

            If Consulta.Open Then
                Me.Data.Tables.Add(Consulta.Data)
                Return True
            Else
                _MsgError = Consulta.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resets _Cols, then copies into it the first row of the first table of _Data. It expects a
    ''' row to be present and the unaliased column names that ListKey selects.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.DefDesc_Id = .Item("DefDesc_Id")
            _Cols.Nombre = .Item("DefDesc_Nombre")
            _Cols.Aplica_Fecha = .Item("DefDesc_Aplica_Fecha")
            _Cols.Aplica_Precio = .Item("DefDesc_Aplica_Precio")
        End With

    End Sub

    ''' <summary>
    ''' Returns one more than the highest DefDesc_Id for _Cols.Emp_Id, or 1 when the company has no
    ''' rows, since MAX over no rows is null. Ids therefore start at 1 for each company. A failed
    ''' query throws instead of returning, and Insert's Catch handles it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim X As New TQuery(_Transaccion.Conexion)

        X.Selected(New TMax(New TField("A", "DefDesc_Id"), "Maximo"))

        X.From(New TFrom("Prov_Def_Descuentos", "A", True))

        X.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))

        If X.Open Then
            If IsDBNull(X.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return X.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(X.MSG_Error)
        End If

    End Function

End Class
