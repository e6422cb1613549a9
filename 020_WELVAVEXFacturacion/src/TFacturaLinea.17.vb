' Looks up discounts and wallet percentages for the articles on invoice lines, reading catalog
' tables through the connection in Me._Transaccion. The discount methods check the article, its
' presence in the billing branch and the client, then call Determina_Descuentos or
' Determina_DescuentosLaboratorio and return or wrap what those leave behind. Results pass through
' shared instance state: Me._Cols.Descuentos and Me._Cols.Porc_Monedero are overwritten on each
' call, so a caller must read a result before the next call on the same object. Errors are logged
' through Metodos.Save_Msg and turn into a Nothing return, usually with a message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' Partial class to manage [Factura] table.<br/>
''' Clase parcial para manejar la tabla [Factura].
''' </summary>
Partial Public Class TFacturaLinea
    Inherits TManagerTable

#Region "Variables for fields and properties. Variables de campos y propiedades"


#End Region

#Region "Functions Publics. Funciones Publicas"

    ''' <summary>
    ''' Obtine y devuelve la coleccion de descuentos para la factura express en base a la aseguradora del cliente y el articulo
    ''' </summary>
    ''' <remarks>Creado: 20141014</remarks>
    Public Function Obtiene_Descuentos_Aseguradora_Articulo_Express(ByVal pEmp_Id As Integer, ByVal pAseguradora_Id As Integer, ByVal pArticulo_Id As String) As TRegFacturaDescuento
        Dim regFacturaDescuento As TRegFacturaDescuento
        Dim dtDescuentos As DataTable

        regFacturaDescuento = Nothing
        Try

            Dim oCon As Acceso_Generico
            Dim oQry As TQuery
            Dim oJoin As TJoin

            'Sumando los descuentos por aseguradora
            oCon = Me._Transaccion.Conexion
            oQry = New TQuery(oCon)
            ' Aseguradora B is joined to Aseguradora_Articulo A on Aseguradora_Id, so the company
            ' filter below can be applied through the insurer.
            oJoin = New TJoin(TTipoJoin.Left, "Aseguradora", "B", True)
            oJoin.Where(New TField("A", "Aseguradora_Id"), OperadoresFiltros.Igual, New TField("B", "Aseguradora_Id"))
            oQry.Selected(New TField("A", "Aseguradora_Articulo_Descuento"))
            oQry.From(New TFrom("Aseguradora_Articulo", "A", True))
            oQry.From(oJoin)
            ' The B.Emp_Id filter sits in the WHERE, not in the join condition. Rows with no
            ' matching insurer have a null B.Emp_Id and are therefore dropped.
            oQry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            oQry.Where(New TField("A", "Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(pAseguradora_Id))
            oQry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            ' A failed Open and an empty result both return Nothing and leave Me._Cols.Descuentos
            ' as it was.
            If oQry.Open() Then
                If oQry.Data.Rows.Count > 0 Then
                    oQry.Data.TableName = "Descuentos"
                    dtDescuentos = oQry.Data.Copy
                    If dtDescuentos.Rows.Count > 0 Then
                        ' Only the first returned row is used. With two matching rows holding 10
                        ' and 15, the record gets whichever comes back first.
                        Me._Cols.Descuentos = New TRegFacturaDescuento
                        Me._Cols.Descuentos.ID = 0
                        Me._Cols.Descuentos.Nombre = "Descuento por aseguradora"
                        ' CDbl throws on a DBNull value, and the Catch then returns Nothing with
                        ' _MsgError set.
                        Me._Cols.Descuentos.Porcentaje = CDbl(dtDescuentos.Rows(0)("Aseguradora_Articulo_Descuento"))
                        Me._Cols.Descuentos.Tipo = TipoDescuento.DescPorcentaje
                        Me._Cols.Descuentos.Origen = OrigenDescuento.DescAseguradora
                        Me._Cols.Descuentos.PrecioDefault = False
                        Me._Cols.Descuentos.Precio = 1
                    End If
                    ' The result is the record now held in Me._Cols.Descuentos, built from this
                    ' query alone.
                    Return Me._Cols.Descuentos
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Any failure is logged, sets _MsgError and yields Nothing.
            Call Metodos.Save_Msg(Me, ex.Message, "Obtiene_Descuentos_Aseguradora_Articulo_Express")
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stops at the first failed check (article, article in branch pSuc_Id, client), returning
    ''' Nothing with a Spanish message in _MsgError. Only after all three pass does it call
    ''' Determina_Descuentos, with its flag False.
    ''' </summary>
    Public Function Obtiene_Descuentos_Articulo(ByVal pEmp_Id As Integer, _
                                                ByVal pSuc_Id As Integer, _
                                                ByVal pArticulo_Id As String, _
                                                ByVal pCliente_Id As Integer, _
                                                ByVal pForma_Pago_Descuento As Integer, _
                                                ByVal pForma_Pago_Tarjeta_Id As Integer, _
                                                Optional ByVal pMarca_Comercial_Id As Int64 = 0) As TRegFacturaDescuento
        Dim regFacturaDescuento As TRegFacturaDescuento
        Dim oArts As Catalogos.TArticulo
        Dim oArtsSuc As Catalogos.TArticuloXSucursal
        Dim oCliente As Catalogos.TCliente
        Dim dtDescs As DataTable

        regFacturaDescuento = Nothing
        Try

            'Checamos que el artículo exista
            oArts = New Catalogos.TArticulo(Me._Transaccion.Conexion)
            With oArts
                .Col.Emp_Id = pEmp_Id
                .Col.Articulo_Id = pArticulo_Id
                ' ListKey is used as a found/not-found test on the key fields just placed in Col.
                If Not .ListKey Then
                    Me._MsgError = "El artículo " & pArticulo_Id & " no existe en el Catálogo."
                    Return Nothing
                End If
            End With

            'Checamos que el artículo esté en la sucursal de facturación
            oArtsSuc = New Catalogos.TArticuloXSucursal(Me._Transaccion.Conexion)
            With oArtsSuc
                .Col.Emp_Id = pEmp_Id
                .Col.Suc_Id = pSuc_Id
                .Col.Articulo_Id = pArticulo_Id
                If Not .ListKey Then
                    Me._MsgError = "El artículo " & pArticulo_Id & " no está en la Sucursal de Facturación."
                    Return Nothing
                End If
            End With

            'Checamos que el cliente esté en nuestro catálogo
            oCliente = New Catalogos.TCliente(Me._Transaccion.Conexion)
            With oCliente
                .Col.Emp_Id = pEmp_Id
                .Col.Cliente_Id = pCliente_Id
                If Not .ListKey Then
                    Me._MsgError = "El cliente " & pCliente_Id & " no existe en el Catálogo."
                    Return Nothing
                End If
            End With

            'Obtenemos los descuentos
            dtDescs = Determina_Descuentos(oArtsSuc.Col, oArts.Col.Categoria_Id, oArts.Col.Depto_Id, oCliente.Col _
                                           , pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, oArts.Col.SubCategoria_Id _
                                           , oArts.Col.SubCategoria2_Id, oArts.Col.SubCategoria3_Id, oArts.Col.SubCategoria4_Id, False, pMarca_Comercial_Id)
            ' The DataTable only decides whether there is a result. The value returned is whatever
            ' Me._Cols.Descuentos holds after Determina_Descuentos ran, and a Nothing table gives
            ' a Nothing return.
            If Not dtDescs Is Nothing Then
                regFacturaDescuento = New TRegFacturaDescuento
                'Pasamos el descuento obtenido
                regFacturaDescuento = Me._Cols.Descuentos
            End If

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Obtiene_Descuentos_Articulo")
            Me._MsgError = ex.Message
            Return Nothing
        End Try

        Return regFacturaDescuento

    End Function

    ''' <summary>
    ''' Makes the same three lookups as Obtiene_Descuentos_Articulo, but a missing article or branch
    ''' entry only writes _MsgError and processing continues. The client lookup's outcome is not
    ''' checked, so Determina_Descuentos (flag True) runs with whatever the Col records hold.
    ''' </summary>
    Public Function Obtiene_Descuentos_Express(ByVal pEmp_id As Integer, _
                                               ByVal pSuc_id As Integer, _
                                               ByVal pArt_id As String, _
                                               ByVal pCliente_id As Integer, _
                                               ByVal pForma_Pago_Descuento As Integer, _
                                               ByVal pForma_Pago_Tarjeta_Id As Integer, _
                                               ByVal pMarcaComercial_Id As Int64) As TRegFacturaDescuento
        Dim regFacturaDescuento As TRegFacturaDescuento
        Dim oArt As Catalogos.TArticulo
        Dim oArtsSuc As Catalogos.TArticuloXSucursal
        Dim oCte As Catalogos.TCliente
        Dim dtDescs As DataTable

        Try

            regFacturaDescuento = Nothing

            oArt = New Catalogos.TArticulo(Me._Transaccion.Conexion)
            oArtsSuc = New Catalogos.TArticuloXSucursal(Me._Transaccion.Conexion)
            oCte = New Catalogos.TCliente(Me._Transaccion.Conexion)

            'Checamos que el artículo exista
            With oArt
                .Col.Emp_Id = pEmp_id
                .Col.Articulo_Id = pArt_id
                If Not .ListKey() Then
                    Me._MsgError = "El artículo " & .Col.Articulo_Id & " no existe."
                End If
            End With

            'Checamos que el artículo esté en la sucursal de facturación
            With oArtsSuc
                .Col.Emp_Id = pEmp_id
                .Col.Suc_Id = pSuc_id
                ' The id comes from oArt.Col rather than pArt_id, i.e. the value held there after
                ' the article lookup.
                .Col.Articulo_Id = oArt.Col.Articulo_Id
                If Not .ListKey() Then
                    Me._MsgError = "El artículo " & oArt.Col.Articulo_Id & " no está en la sucursal de facturación."
                End If
            End With

            'Checamos que el cliente esté en nuestro catálogo
            With oCte
                .Col.Emp_Id = pEmp_id
                .Col.Cliente_Id = pCliente_id
                ' Whether the client was found is not checked here.
                .ListKey()
            End With

            'Determinamos los descuentos por cliente, convenio, etc
            dtDescs = Determina_Descuentos(oArtsSuc.Col, oArt.Col.Categoria_Id, oArt.Col.Depto_Id, oCte.Col _
                                           , pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, oArt.Col.SubCategoria_Id _
                                           , oArt.Col.SubCategoria2_Id, oArt.Col.SubCategoria3_Id, oArt.Col.SubCategoria4_Id _
                                           , True, pMarcaComercial_Id)
            If Not dtDescs Is Nothing Then
                regFacturaDescuento = New TRegFacturaDescuento
                'Pasamos el descuentoobtenido
                regFacturaDescuento = Me._Cols.Descuentos
            End If

            Return regFacturaDescuento

        Catch ex As Exception
            ' This Catch logs under the label Determina_Descuentos_Express and does not set
            ' _MsgError.
            Call Metodos.Save_Msg(Me, ex.Message, "Determina_Descuentos_Express")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the laboratory discounts for one article in one branch, wrapped in a new DataSet. It
    ''' returns Nothing when no table comes back or an exception occurs. Failed article or branch
    ''' lookups only record a message and do not stop the call.
    ''' </summary>
    Public Function ListDescuentosLaboratorio_Express(ByVal pEmp_id As Integer, _
                                                      ByVal pSuc_id As Integer, _
                                                      ByVal pArt_id As String) As DataSet

        Dim oArt As Catalogos.TArticulo
        Dim oArtsSuc As Catalogos.TArticuloXSucursal
        Dim dtDescs As DataTable
        Dim dsDescs As DataSet

        Try

            oArt = New Catalogos.TArticulo(Me._Transaccion.Conexion)

            'Checamos que el artículo exista
            With oArt
                .Col.Emp_Id = pEmp_id
                .Col.Articulo_Id = pArt_id
                If Not .ListKey() Then
                    Me._MsgError = "El artículo " & .Col.Articulo_Id & " no existe."
                End If
            End With

            oArtsSuc = New Catalogos.TArticuloXSucursal(Me._Transaccion.Conexion)

            'Checamos que el artículo esté en la sucursal de facturación
            With oArtsSuc
                .Col.Emp_Id = pEmp_id
                .Col.Suc_Id = pSuc_id
                .Col.Articulo_Id = oArt.Col.Articulo_Id
                If Not .ListKey() Then
                    Me._MsgError = "El artículo " & oArt.Col.Articulo_Id & " no está en la sucursal de facturación."
                End If
            End With

            'Determinamos los descuentos por cliente, convenio, etc
            dtDescs = Determina_DescuentosLaboratorio(oArtsSuc.Col, Now.Date().DayOfWeek)
            ' The weekday passed above comes from the local clock of the machine running this
            ' code, using .NET's DayOfWeek numbering (Sunday = 0).
            dsDescs = New DataSet

            If Not IsNothing(dtDescs) Then
                ' DataSet.Tables.Add throws if the table already belongs to another DataSet, and
                ' the Catch then returns Nothing.
                dsDescs.Tables.Add(dtDescs)
                Return dsDescs
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Determinar_Articulo_Porc_Monedero")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a two-column table (Articulo_Id, PorcMonedero) for a comma-separated list of article
    ''' ids and returns it in a new DataSet. It returns Nothing if any exception occurs.
    ''' </summary>
    Public Function ListArticulo_Porc_Monedero(ByVal pEmp_id As Integer, _
                                               ByVal pSuc_id As Integer, _
                                               ByVal pLista_Articulos As String, _
                                               ByVal pMonederoTarj_Id As String) As DataSet

        Dim oArt As Catalogos.TArticulo
        Dim dtArticuloPorcMonedero As DataTable
        Dim dsArticuloMonedero As DataSet

        Try

            ' A single TArticulo is reused for every id, with its Col key fields overwritten on
            ' each pass.
            oArt = New Catalogos.TArticulo(Me._Transaccion.Conexion)

            dtArticuloPorcMonedero = New DataTable("Articulos_PorcMonedero")
            dtArticuloPorcMonedero.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
            dtArticuloPorcMonedero.Columns.Add(New DataColumn("PorcMonedero", System.Type.GetType("System.Decimal")))

            ' Split keeps each item exactly as written, so spaces around commas stay part of the
            ' id. A Nothing list throws, and the method returns Nothing.
            For Each it As String In pLista_Articulos.Split(","c)

                'Checamos que el artículo exista
                With oArt
                    .Col.Emp_Id = pEmp_id
                    .Col.Articulo_Id = it
                    ' Ids that are not found get no row and no message. For example, "A1,B2" with
                    ' B2 missing yields one row, and a repeated id yields repeated rows.
                    If .ListKey() Then
                        Call Determinar_Porc_Monedero(pEmp_id, pSuc_id, oArt.Col.Articulo_Id, oArt.Col.Categoria_Id, oArt.Col.SubCategoria_Id _
                                      , oArt.Col.SubCategoria2_Id, oArt.Col.SubCategoria3_Id, oArt.Col.SubCategoria4_Id, pMonederoTarj_Id)

                        Dim r As DataRow
                        r = dtArticuloPorcMonedero.NewRow
                        r("Articulo_Id") = oArt.Col.Articulo_Id
                        ' The percentage is read from Me._Cols.Porc_Monedero right after
                        ' Determinar_Porc_Monedero runs for this article, before the next
                        ' article's call overwrites it.
                        r("PorcMonedero") = Me._Cols.Porc_Monedero
                        dtArticuloPorcMonedero.Rows.Add(r)

                    End If

                End With
            Next

            ' The table is returned even when no id was found, so an empty table means no matches,
            ' while Nothing means an error.
            dsArticuloMonedero = New DataSet
            dsArticuloMonedero.Tables.Add(dtArticuloPorcMonedero)
            Return dsArticuloMonedero

        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Determinar_Articulo_Porc_Monedero")
            Return Nothing
        End Try
    End Function

#End Region

End Class
