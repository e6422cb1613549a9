' Looks up articles for invoice lines and loads the results into the table state inherited from
' TManagerTable. There are four kinds of lookup: a name search that adds per-client tax totals,
' promotion lookups, a single-article lookup with available stock, and a list of other branches
' that stock an article. The query methods follow the same pattern: they build a TQuery over the
' transaction's connection, then call Clear, add the query's table to _Data, and set _Eof. Every
' method that resolves an article ID first maps it to its equivalent with Determina_Equivalente.
' Failures are passed to Save_Msg and end in Nothing or False.
Imports WELVAVEX.Seguridad
Imports WELVAVEX.ContabilidadIntegrada.Interfaz
Imports WELVAVEX.Contabilidad.Constantes
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Controles
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES.Metodos
Imports Welvavex.Parametros
Imports System.Web.UI.WebControls
Imports NReco.PdfGenerator
Imports Neodynamic.SDK.Barcode
Imports System.Drawing.Imaging
Imports QRCoder
Imports System.IO.Compression
Imports System.Text.Encoding
Imports WELVAVEX.Inventario
Imports WELVAVEX.ContabilidadIntegrada
Imports System.Net.Security
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Partial Public Class TFacturaLinea
  Inherits TManagerTable
#Region "Variables"
#End Region

#Region "Buscar Articulos por nombre sin existencias"

  ''' <summary>
  ''' Returns _Data, or Nothing when there are no matches, the query fails or an exception occurs.
  ''' Each row's Impuesto column first holds AxS_Porc_Impuesto, then is overwritten with the sum of
  ''' Impuesto_Monto from Determina_Impuestos for the given client.
  ''' </summary>
  Public Function ListBuscarArtNombre_ImpCliente(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_Nombre As String, ByVal pCliente_id As Integer) As DataSet
    Try

      Dim vSql As TQuery = New TQuery(_Transaccion.Conexion)
      Dim vCliente As TCliente = New TCliente(_Transaccion.Conexion)
      Dim vTblImpuesto As DataTable
      ' The running total is a Decimal, so each added Impuesto_Monto keeps its fractional part
      ' when stored.
      Dim vSumImp As Decimal = 0

      vSql.Selected(New TField("A", "Articulo_Id", "ID"))
      vSql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
      vSql.Selected(New TField("A", "Articulo_Decimales", "Decimales"))
      vSql.Selected(New TField("AxS", "AxS_Precio1", "Precio"))
      vSql.Selected(New TField("AxS", "AxS_Porc_Impuesto", "Impuesto"))

      vSql.From(New TFrom("Articulo_Info", "A", True))
      vSql.From(New TFrom("Articulo_X_Bodega", "AXB", True))
      vSql.From(New TFrom("Articulo_X_Sucursal", "AXS", True))

      ' These join conditions link the three tables on company and article, and link branch to
      ' warehouse on branch. Each row is then one article's branch price together with its
      ' warehouse record.
      vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_ID"))
      vSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))
      vSql.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("AXS", "Emp_ID"))
      vSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))
      vSql.Where(New TField("AxS", "Emp_ID"), OperadoresFiltros.Igual, New TField("AxB", "Emp_ID"))
      vSql.Where(New TField("AxS", "Suc_ID"), OperadoresFiltros.Igual, New TField("AxB", "Suc_ID"))
      vSql.Where(New TField("AxS", "Articulo_ID"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_ID"))
      ' Only warehouse rows marked active are listed, so an inactive article-warehouse link hides
      ' the article.
      vSql.Where(New TField("AxB", "AxB_Activo"), OperadoresFiltros.Igual, New TValue(True))

      vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
      vSql.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
      vSql.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBod_id))
      ' The name is matched with the Parecido operator over a TConjunto built from the search
      ' text, not by exact equality.
      vSql.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pArt_Nombre))
      vSql.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

      If vSql.Open() Then
        If vSql.RowCount > 0 Then
          _Eof = False
          Clear()
          _Data.Tables.Add(vSql.Data)

          ' The client is loaded once, before the loop, so every article's tax is worked out
          ' against the same client record.
          vCliente.Col.Emp_Id = pEmp_id ' Determinar el tipo de cliente 
          vCliente.Col.Cliente_Id = pCliente_id
          vCliente.ListKey()

          For Each dtRow As DataRow In vSql.Data.Rows
            vTblImpuesto = Determina_Impuestos(pEmp_id, pSuc_id, dtRow.Item("ID"), vCliente.Col)
            ' Impuesto is reset to 0 so that an article with no tax rows shows 0 rather than the
            ' percentage read from the branch table. For example, tax rows of 1.5 and 0.75 give an
            ' Impuesto of 2.25.
            dtRow("Impuesto") = 0
            vSumImp = 0
            If vTblImpuesto.Rows.Count > 0 Then
              For Each dtRowImp As DataRow In vTblImpuesto.Rows
                vSumImp = vSumImp + dtRowImp.Item("Impuesto_Monto")
              Next

              dtRow("Impuesto") = vSumImp
            End If
            vTblImpuesto.Clear()

          Next

          ' This call runs only after every row's Impuesto has been replaced with the summed
          ' amount.
          Record_Load()
          Return _Data
        Else
          ' An empty result sets _Eof and clears _MsgError, while the exception path below stores
          ' the error text in _MsgError.
          _Eof = True
          _MsgError = ""
          _Cols.Initialize()
          Return Nothing
        End If
      Else
        Save_Msg(Me, vSql.MSG_Error, "GetListArtNombre_ImpCliente")
        Return Nothing
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return Nothing
    End Try
  End Function

#End Region

  ''' <summary>
  ''' Maps the article to its equivalent before looking up promotions, so a promotion defined on the
  ''' equivalent article applies to the code entered. The optional client ID and client type default
  ''' to 0 and are passed on unchanged, as is the quantity.
  ''' </summary>
  Public Function Determina_Promocion(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer,
                              ByVal pArt_id As String, ByVal pCantidad As Integer, Optional ByVal pCliente_id As Integer = 0,
                              Optional ByVal pCliente_Tipo As Integer = 0) As TRegFacturaPromocion
    Try
      Dim vArticulo As New TArticulo(_Transaccion.Conexion)

      vArticulo.Col.Emp_Id = pEmp_id
      vArticulo.Col.Articulo_Id = vArticulo.Determina_Equivalente(pEmp_id, pArt_id)
      Determina_Promocion = Determina_Promociones(pEmp_id, pSuc_id, vArticulo.Col.Articulo_Id, pCantidad, pCliente_id, pCliente_Tipo)
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      Determina_Promocion = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Follows the same equivalent-article step as Determina_Promocion but looks up the sponsor
  ''' promotion, which takes no quantity or client.
  ''' </summary>
  Public Function Determina_Promocion_Patrocinar(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer,
                              ByVal pArt_id As String) As TRegPromocionPatrocinador
    Try
      Dim vArticulo As New TArticulo(_Transaccion.Conexion)

      vArticulo.Col.Emp_Id = pEmp_id
      vArticulo.Col.Articulo_Id = vArticulo.Determina_Equivalente(pEmp_id, pArt_id)
      Determina_Promocion_Patrocinar = Determina_Promocion_Patrocinador(pEmp_id, pSuc_id, vArticulo.Col.Articulo_Id)
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      Determina_Promocion_Patrocinar = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns one TRegArticulo for the equivalent of pArt_ID in the given company, branch and
  ''' warehouse, or Nothing when there is no row, the query fails or an exception occurs. Unlike the
  ''' name search, this lookup has no active-warehouse filter.
  ''' </summary>
  Public Function BuscarArticulo(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_ID As String) As TRegArticulo
    Try
      Dim vSql As TQuery = New TQuery(_Transaccion.Conexion)
      Dim vArtEq As TArticulo = New TArticulo(_Transaccion.Conexion)

      ' The parameter is overwritten with the equivalent ID, so the query below filters on the
      ' resolved article rather than the code that was passed in.
      pArt_ID = vArtEq.Determina_Equivalente(pEmp_id, pArt_ID)

      vSql.Selected(New TField("A", "Articulo_Id", "ID"))
      vSql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
      vSql.Selected(New TField("A", "Articulo_Decimales", "Decimales"))
      vSql.Selected(New TField("AxS", "AxS_Precio1", "Precio"))
      ' Available stock is computed in the query as on-hand minus committed. For example, 10 on
      ' hand with 3 committed gives an Existencia of 7.
      vSql.Selected(New TField("(AXB.AxB_Existencia - AXB.AxB_Comprometido) Existencia"))
      vSql.Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Codigo_Principal"))

      vSql.From(New TFrom("Articulo_Info", "A", True))
      vSql.From(New TFrom("Articulo_X_Bodega", "AXB", True))
      vSql.From(New TFrom("Articulo_X_Sucursal", "AXS", True))

      vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_ID"))
      vSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))
      vSql.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("AXS", "Emp_ID"))
      vSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))
      vSql.Where(New TField("AxS", "Emp_ID"), OperadoresFiltros.Igual, New TField("AxB", "Emp_ID"))
      vSql.Where(New TField("AxS", "Suc_ID"), OperadoresFiltros.Igual, New TField("AxB", "Suc_ID"))
      vSql.Where(New TField("AxS", "Articulo_ID"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_ID"))

      vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
      vSql.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
      vSql.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBod_id))
      vSql.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(pArt_ID))

      If vSql.Open() Then
        If vSql.RowCount > 0 Then
          _Eof = False
          Clear()
          _Data.Tables.Add(vSql.Data)

          Dim vArt As New TRegArticulo
          ' Only the first row is read, since the filters fix company, branch, warehouse and
          ' article ID.
          vArt.Articulo_Id = Me.Data.Tables(0).Rows(0).Item("ID").ToString
          vArt.Codigo_Principal = Me.Data.Tables(0).Rows(0).Item("Articulo_Codigo_Principal").ToString
          vArt.Nombre = Me.Data.Tables(0).Rows(0).Item("Nombre").ToString
          ' The price is converted to a string here before it is assigned to Precio1.
          vArt.Precio1 = Me.Data.Tables(0).Rows(0).Item("Precio").ToString
          vArt.Decimales = Me.Data.Tables(0).Rows(0).Item("Decimales")
          vArt.Existencia = Me.Data.Tables(0).Rows(0).Item("Existencia")

          Return vArt
        Else
          _Eof = True
          _MsgError = ""
          _Cols.Initialize()
          Return Nothing
        End If
      Else
        Save_Msg(Me, vSql.MSG_Error, "BuscarArticulo")
        Return Nothing
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Reports success as a Boolean and leaves the rows in _Data. The rows are the other branches of
  ''' the same company that hold pArt_ID in a warehouse with an ID above 0, with each warehouse's
  ''' stock. The current branch is loaded first because its Nivel IDs drive the filter.
  ''' </summary>
  Public Function BuscarArticuloSucursales(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_ID As String, ByVal Tipo_Busqueda As Integer) As Boolean
    Try

      Dim vSuc As TSucursal = New TSucursal(_Transaccion.Conexion)

      vSuc.Col.Emp_Id = pEmp_id
      vSuc.Col.Suc_Id = pSuc_id

      If (vSuc.ListKey) Then

        Dim vSql As TQuery = New TQuery(_Transaccion.Conexion)

        vSql.Selected(New TField("A", "Suc_id", "ID"))
        vSql.Selected(New TField("A", "Suc_Nombre", "Nombre"))
        vSql.Selected(New TField("Axb", "Axb_Existencia", "Existencia"))
        vSql.Selected(New TField("AxB", "Bodega_ID", "Bodega"))

        vSql.From(New TFrom("Sucursal", "A", True))
        vSql.From(New TFrom("Articulo_X_Bodega", "AXB", True))

        vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        ' The requesting branch is excluded, so only other branches are listed.
        vSql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Diferente, New TValue(pSuc_id))

        ' TIPO DE BUSQUEDA
        ' 1 POR CLASE
        ' 2 POR GRUPO
        ' 3 POR SUB_GRUPO GRUPO

        If Tipo_Busqueda = 1 Then
          ' Each search type adds one more level that must match the current branch: 1 matches
          ' Nivel1 only, 2 also matches Nivel2, and 3 also matches Nivel3. Any other value adds no
          ' level filter, so every other branch of the company qualifies.
          vSql.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(vSuc.Col.Nivel1_Id))
        ElseIf Tipo_Busqueda = 2 Then
          vSql.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(vSuc.Col.Nivel1_Id))
          vSql.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(vSuc.Col.Nivel2_Id))
        ElseIf Tipo_Busqueda = 3 Then
          vSql.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(vSuc.Col.Nivel1_Id))
          vSql.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(vSuc.Col.Nivel2_Id))
          vSql.Where(New TField("A", "Nivel3_id"), OperadoresFiltros.Igual, New TValue(vSuc.Col.Nivel3_Id))
        End If

        vSql.Where(New TField("AxB", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
        vSql.Where(New TField("AxB", "Suc_ID"), OperadoresFiltros.Igual, New TField("A", "Suc_ID"))
        ' Warehouse rows with an ID of 0 or less are left out.
        vSql.Where(New TField("AxB", "Bodega_ID"), OperadoresFiltros.Mayor, New TValue(0))
        vSql.Where(New TField("AxB", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(pArt_ID))

        ' Rows are sorted by branch name and then by warehouse, so a branch's warehouses appear
        ' together.
        vSql.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)
        vSql.OrdenBy(New TField("AxB", "Bodega_ID"), TipoOrden.Ascendente)

      If vSql.Open() Then
        Clear()
          _Data.Tables.Add(vSql.Data)
          ' An empty result still returns True. Callers tell "no branches" apart from a failed
          ' query by checking _Eof.
          _Eof = vSql.RowCount = 0
          _MsgError = ""
        _Cols.Initialize()
          Return True
      Else
        Save_Msg(Me, vSql.MSG_Error, "BuscarArticuloSucursales")
          _MsgError = vSql.MSG_Error
          Return False
      End If

      Else
        ' When the requesting branch cannot be loaded by key, its error message is passed on and
        ' no query is run.
        _MsgError = vSuc.MSG_Error
        Return False
      End If

    Catch ex As Exception
        Save_Msg(Me, ex.Message, ex.Source)
        _MsgError = ex.Message
        Return False
    End Try
  End Function

End Class
