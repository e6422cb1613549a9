' Keeps the rows of PV_Lista_Precios_Detalle, one per company, price list and article, each with
' an EAN, an alternate description, a net price and a tax-included final price. Insert, Modify,
' Remove and ListKey take their key and values from the shared _Cols record, while List and Lista
' return active rows joined to Articulo_Info. Deletion is logical: Detalle_Estado flips between
' "A" and "I", and the row stays in the table. Ejecutar_Articulos_Wizard runs inside a
' transaction, first marking every article of the list inactive and then inserting or reactivating
' the chosen ones. Failures are reported through the return value and _MsgError.
Option Explicit On
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TListaPreciosDetalle
    Inherits TManagerTable
    ''' <summary>
    ''' Shared record that every single-row operation reads its key (Emp_Id, ListaP_Id, Articulo_Id)
    ''' and values from. ListKey fills it and List resets it. The wizard helpers read Emp_Id and
    ''' ListaP_Id from it, so callers must set both before calling Ejecutar_Articulos_Wizard.
    ''' </summary>
    Private _Cols As TRegListaPreciosDetalle
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegListaPreciosDetalle()
    End Sub

    Public Property Col As TRegListaPreciosDetalle
        Get
            Return _Cols
        End Get
        Set(value As TRegListaPreciosDetalle)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Takes _Cols.Precio as the tax-included price and stores it as Detalle_Precio_Final. It also
    ''' derives the net Detalle_Precio by dividing by (1 + rate/100). Example: Precio 116 with
    ''' PorcImpuesto 16 gives 116 / 1.16 = 100. No Detalle_Estado is written, so the new row appears
    ''' in List and Lista only if its stored state is "A".
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim lK As New TImpuesto(_Transaccion.Conexion)
            Dim lPrecio As Double
            Dim pSQL As New TInsert(_Transaccion.Conexion)
            pSQL.Clear()
            pSQL.Table = "PV_Lista_Precios_Detalle"
            pSQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            pSQL.Into("ListaP_id", New TValue(_Cols.ListaP_Id))
            pSQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            pSQL.Into("Detalle_Codigo_EAN", New TValue(_Cols.Codigo_EAN))
            pSQL.Into("Detalle_Desc_Alterna", New TValue(_Cols.Desc_Alterna))
            ' Only the price calculation sits in this inner Try. If the tax lookup or the read of
            ' PorcImpuesto throws, both price columns are written as 0 and the insert still runs.
            Try
                'Calculo Precio sin impuesto
                lK.Clear()
                lPrecio = _Cols.Precio
                ' When the lookup returns False, no rate applies and the net price equals the
                ' final price.
                If lK.ObtenerPorcentajeImpuestoXArticulo(_Cols.Emp_Id, 0, _Cols.Articulo_Id) Then
                    lPrecio = lPrecio / (CDbl(lK.Data.Tables(0).Rows(0)("PorcImpuesto")) / 100 + 1)
                End If
                pSQL.Into("Detalle_Precio", New TValue(lPrecio))
                pSQL.Into("Detalle_Precio_Final", New TValue(_Cols.Precio))
            Catch ex As Exception
                pSQL.Into("Detalle_Precio", New TValue(0))
                pSQL.Into("Detalle_Precio_Final", New TValue(0))
            End Try
            If pSQL.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSQL.MSG_Error, "Insert")
                Me._MsgError = pSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row matched by the full three-part key and, as a side effect, reactivates it by
    ''' setting Detalle_Estado to "A". It reads _Cols.Precio_Final, not _Cols.Precio as Insert does,
    ''' and recomputes the net price with the same formula.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim pSQL As New TUpdate(_Transaccion.Conexion)
            pSQL.Table = "PV_Lista_Precios_Detalle"
            pSQL.SetValue("Detalle_Codigo_EAN", New TValue(_Cols.Codigo_EAN))
            pSQL.SetValue("Detalle_Desc_Alterna", New TValue(_Cols.Desc_Alterna))
            ' Detalle_Precio_Final is set after this block, so a failed tax lookup zeroes only
            ' Detalle_Precio. The final price is still saved.
            Try
                'Calculo Precio sin impuesto
                Dim lK As New TImpuesto(_Transaccion.Conexion)
                Dim pPrecio As Double
                pPrecio = _Cols.Precio_Final
                If lK.ObtenerPorcentajeImpuestoXArticulo(_Cols.Emp_Id, 0, _Cols.Articulo_Id) Then
                    pPrecio = _Cols.Precio_Final / (CDbl(lK.Data.Tables(0).Rows(0)("PorcImpuesto")) / 100 + 1)
                End If
                pSQL.SetValue("Detalle_Precio", New TValue(pPrecio))
            Catch ex As Exception
                pSQL.SetValue("Detalle_Precio", New TValue(0))
            End Try
            pSQL.SetValue("Detalle_Precio_Final", New TValue(_Cols.Precio_Final))
            pSQL.SetValue("Detalle_Estado", New TValue("A"))
            pSQL.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))

            pSQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            pSQL.Where(New TField("ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
            pSQL.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Not pSQL.Execute() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSQL.MSG_Error, "Modify")
                Me._MsgError = pSQL.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logical delete: sets the state to "I" and stamps the time, keeping the row. Modify or the
    ''' wizard can later bring it back to "A".
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim pSQL As New TUpdate(_Transaccion.Conexion)
            pSQL.Table = "PV_Lista_Precios_Detalle"
            pSQL.SetValue("Detalle_Estado", New TValue("I"))
            pSQL.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
            pSQL.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            pSQL.Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
            pSQL.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If pSQL.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSQL.MSG_Error, "Remove")
                Me._MsgError = pSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by the full key into _Data and copies it into _Cols through Record_Load. There
    ''' is no Detalle_Estado filter, so inactive rows load too. It returns False both when no row
    ''' exists (_Eof becomes True, _Cols is reinitialized) and when the query fails; _MsgError tells
    ''' the two apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim pSQL As New TQuery(_Transaccion.Conexion)
            pSQL.Selected(New TField("A", "Articulo_Id"))
            pSQL.Selected(New TField("A", "Detalle_Codigo_EAN"))
            pSQL.Selected(New TField("A", "Detalle_Desc_Alterna"))
            pSQL.Selected(New TField("A", "Detalle_Precio_Final"))
            pSQL.From(New TFrom("PV_Lista_Precios_Detalle", "A", True))
            pSQL.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            pSQL.Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
            pSQL.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If pSQL.Open Then
                If pSQL.RowCount > 0 Then
                    _Eof = False 'Sabemos que tiene por lo menos uno 
                    Me.Clear()
                    ' Record_Load reads Tables(0).Rows(0), and the RowCount check above guarantees
                    ' that row exists.
                    _Data.Tables.Add(pSQL.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    'Limpiamos columnas
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSQL.MSG_Error, "ListKey")
                Me._MsgError = pSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Leaves in _Data the active rows of list Param.Id for company Param.Empresa, joined to
    ''' Articulo_Info on company and article. Columns are aliased Id, Nombre, EAN, Desc_Alterna and
    ''' Precio. It returns True even with zero rows; the empty result shows up as _Eof = True.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim pSQL As New TQuery(_Transaccion.Conexion)
            pSQL.Selected(New TField("A", "Articulo_Id", "Id"))
            pSQL.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            pSQL.Selected(New TField("A", "Detalle_Codigo_EAN", "EAN"))
            pSQL.Selected(New TField("A", "Detalle_Desc_Alterna", "Desc_Alterna"))
            pSQL.Selected(New TField("A", "Detalle_Precio_Final", "Precio"))
            pSQL.From(New TFrom("PV_Lista_Precios_Detalle", "A", True))
            pSQL.From(New TFrom("Articulo_Info", "B", True))
            pSQL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            pSQL.Where(New TField("A", "ListaP_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            pSQL.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            pSQL.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            pSQL.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' TipoFiltro Nombre adds a Parecido match on the article name and Id adds one on the
            ' article id. Any other value applies no extra filter.
            If Param.TipoFiltro = TParam.Nombre Then
                pSQL.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            Else
                If Param.TipoFiltro = TParam.Id Then
                    pSQL.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                End If
            End If

            If pSQL.Open Then
                _Eof = (pSQL.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(pSQL.Data)
                Me._MsgError = ""
                'Limpiamos columnas
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSQL.MSG_Error, "List")
                Me._MsgError = pSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns the rows as new records instead of keeping them in
    ''' _Data. On a query failure or exception it returns Nothing. With no matching rows it returns
    ''' an empty list.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegListaPreciosDetalle)
        Try
            Dim lDatos As New List(Of TRegListaPreciosDetalle)
            Dim pSQL As New TQuery(_Transaccion.Conexion)
            pSQL.Selected(New TField("A", "Articulo_Id", "Id"))
            pSQL.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            pSQL.Selected(New TField("A", "Detalle_Codigo_EAN", "EAN"))
            pSQL.Selected(New TField("A", "Detalle_Desc_Alterna", "Desc_Alterna"))
            pSQL.Selected(New TField("A", "Detalle_Precio_Final", "Precio"))
            pSQL.From(New TFrom("PV_Lista_Precios_Detalle", "A", True))
            pSQL.From(New TFrom("Articulo_Info", "B", True))
            pSQL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            pSQL.Where(New TField("A", "ListaP_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            pSQL.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            pSQL.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            pSQL.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            If Param.TipoFiltro = TParam.Nombre Then
                pSQL.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            Else
                If Param.TipoFiltro = TParam.Id Then
                    pSQL.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                End If
            End If

            If pSQL.Open Then
                ' Each record gets only the article fields and the final price. Emp_Id and
                ' ListaP_Id are left unset.
                lDatos = (From lRow In pSQL.Data.Rows
                          Select New TRegListaPreciosDetalle With {
                      .Articulo_Id = lRow("Id"),
                      .Articulo_Nombre = lRow("Nombre"),
                      .Codigo_EAN = lRow("EAN"),
                      .Desc_Alterna = lRow("Desc_Alterna"),
                      .Precio_Final = CDbl(lRow("Precio"))
                  }).ToList()
            Else
                Throw New Exception(pSQL.MSG_Error)
            End If
            Return lDatos
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The order of the steps matters. Every article of the list is first marked inactive, and then
    ''' only the chosen set is inserted or reactivated, so afterwards exactly that set is active.
    ''' With pDatos Nothing, the set comes from TDescuento. An empty but non-Nothing pDatos makes
    ''' Insert_Articulos_Wizard throw. Any failure rolls back the transaction, including the
    ''' deactivation.
    ''' </summary>
    Public Function Ejecutar_Articulos_Wizard(pParam As ParamFilter, pDatos As List(Of TRegListaPreciosDetalle)) As Boolean
        Try
            ' The transaction opens before the first update, so the deactivation and the inserts
            ' commit or roll back together.
            Me._Transaccion.BeginTransaction()

            ' 1. Deshabilitamos los artículos de la lista
            If Not Delete_Articulos_Wizard() Then
                Throw New Exception(Me._MsgError)
            End If

            ' 2. Insertamos los Nuevos Articulos, si hay
            If Not IsNothing(pDatos) Then
                If Not Insert_Articulos_Wizard(pDatos) Then
                    Throw New Exception(Me._MsgError)
                End If
            Else
                If Not Insert_Todos_Articulos_Wizard(pParam) Then
                    Throw New Exception(Me._MsgError)
                End If
            End If
            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data into _Cols after clearing it. It reads only the four columns
    ''' ListKey selects. Emp_Id and ListaP_Id are not in that result and are not set from it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Articulo_Id = CType(row.Item("Articulo_Id"), String)
        _Cols.Codigo_EAN = CType(row.Item("Detalle_Codigo_EAN"), String)
        _Cols.Desc_Alterna = CType(row.Item("Detalle_Desc_Alterna"), String)
        _Cols.Precio_Final = CType(row.Item("Detalle_Precio_Final"), Double)
        row = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Marks every row of the list inactive by filtering on company and list only, with no article
    ''' condition. Errors are caught and returned as False, so the caller decides whether to roll
    ''' back.
    ''' </summary>
    Private Function Delete_Articulos_Wizard() As Boolean
        Dim lResult As Boolean = True
        Try
            Dim pSQL As New TUpdate(_Transaccion.Conexion)
            pSQL.Table = "PV_Lista_Precios_Detalle"
            pSQL.SetValue("Detalle_Estado", New TValue("I"))
            pSQL.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
            pSQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            pSQL.Where(New TField("ListaP_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.ListaP_Id))
            If Not pSQL.Execute Then
                Throw New Exception(pSQL.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Delete_Articulos_Wizard")
            Me._MsgError = ex.Message
            lResult = False
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Walks the records one by one. An article already in the list, whatever its state, is
    ''' reactivated with a new timestamp. Any other article is inserted with only its three key
    ''' columns. A Nothing or empty list throws "No hay artículos para insertar." An insert failure
    ''' returns False at once. An update failure is thrown and caught below.
    ''' </summary>
    Private Function Insert_Articulos_Wizard(pDatos As List(Of TRegListaPreciosDetalle)) As Boolean
        Dim lResult As Boolean = True
        Try
            Dim pSQL As New TInsert(_Transaccion.Conexion)
            If Not IsNothing(pDatos) AndAlso pDatos.Count > 0 Then
                For Each lRow In pDatos
                    ' ExisteArticulo checks against _Cols.Emp_Id and _Cols.ListaP_Id, while the
                    ' insert and update below use the record's own Emp_Id and ListaP_Id.
                    If Not ExisteArticulo(lRow.Articulo_Id) Then
                        pSQL.Table = "PV_Lista_Precios_Detalle"
                        pSQL.Into("Emp_Id", New TValue(lRow.Emp_Id))
                        pSQL.Into("ListaP_Id", New TValue(lRow.ListaP_Id))
                        pSQL.Into("Articulo_Id", New TValue(lRow.Articulo_Id))
                        If pSQL.Execute() Then
                            ' The single TInsert is reused for every record. Clear after each
                            ' success keeps the next row's Into values from piling onto the
                            ' previous ones.
                            pSQL.Clear()
                        Else
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSQL.MSG_Error, "Insertar_Articulos")
                            Me._MsgError = pSQL.MSG_Error
                            Return False
                        End If
                    Else
                        Dim pUpdate As New TUpdate(_Transaccion.Conexion)
                        pUpdate.Table = "PV_Lista_Precios_Detalle"
                        pUpdate.SetValue("Detalle_Estado", New TValue("A"))
                        pUpdate.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))

                        pUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(lRow.Emp_Id))
                        pUpdate.Where(New TField("ListaP_Id"), OperadoresFiltros.Igual, New TValue(lRow.ListaP_Id))
                        pUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(lRow.Articulo_Id))
                        If Not pUpdate.Execute Then
                            Throw New Exception(pUpdate.MSG_Error)
                        End If
                    End If
                Next
            Else
                Throw New Exception("No hay artículos para insertar.")
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            lResult = False
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Returns True when a row with this article exists in the _Cols company and list, active or
    ''' not. That is why existing rows are reactivated rather than inserted again. A failed query
    ''' leaves the result False and records the error in _MsgError.
    ''' </summary>
    Private Function ExisteArticulo(pArticulo_Id As String) As Boolean
        Dim lResult As Boolean = False
        Try
            Dim pSQL As New TQuery(_Transaccion.Conexion)
            pSQL.Selected(New TField("A", "Emp_Id"))
            pSQL.From(New TFrom("PV_Lista_Precios_Detalle", "A", True))
            pSQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            pSQL.Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.ListaP_Id))
            pSQL.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            If pSQL.Open() Then
                lResult = (pSQL.RowCount > 0)
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, pSQL.MSG_Error, "Existe Articulo")
                Me._MsgError = pSQL.MSG_Error
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Gets the candidate articles from TDescuento.Consultar_Articulos_Por_Asociar and builds one
    ''' record per returned "Id" using the _Cols company and list. It then hands them to
    ''' Insert_Articulos_Wizard. A query failure throws lDesc.MSG_Error, and an empty result throws
    ''' the "No hay artículos" message.
    ''' </summary>
    Private Function Insert_Todos_Articulos_Wizard(pParam As ParamFilter) As Boolean
        Dim lResult As Boolean = True
        Try
            Dim lDatos As New List(Of WELVAVEX.AccesoTablas.TRegListaPreciosDetalle)
            Dim lDesc As New TDescuento(Me._Transaccion.Conexion)
            If lDesc.Consultar_Articulos_Por_Asociar(pParam) Then
                If Not IsNothing(lDesc.Data) AndAlso lDesc.Data.Tables.Count > 0 AndAlso lDesc.Data.Tables(0).Rows.Count > 0 Then
                    lDatos = (From lRow In lDesc.Data.Tables(0).Rows
                              Select New TRegListaPreciosDetalle With {
                                   .Emp_Id = Me._Cols.Emp_Id,
                                   .ListaP_Id = Me._Cols.ListaP_Id,
                                   .Articulo_Id = lRow("Id")
                               }).ToList()
                    If Not IsNothing(lDatos) AndAlso lDatos.Count > 0 Then
                        lResult = Me.Insert_Articulos_Wizard(lDatos)
                    End If
                Else
                    Throw New Exception("No hay artículos para insertar.")
                End If
            Else
                Throw New Exception(lDesc.MSG_Error)
            End If
        Catch ex As Exception
            Me._MsgError = ex.Message
            lResult = False
        End Try
        Return lResult
    End Function

End Class
