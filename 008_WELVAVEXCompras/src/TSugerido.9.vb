' Loads a purchase-suggestion header (Sugerido_Encabezado) into _Cols, reads its XML parameter
' text into filter fields, and gives new headers a per-company number. Record_Load copies the
' first data row into _Cols and sets Valor_PVD from the company's PVD day settings.
' ObtenerParametros reads _Cols.Parametros, so it only sees real values once a record has been
' loaded into _Cols. GetNext_Identity numbers each company's headers separately, one above that
' company's highest existing Sugerido_Id.
Imports WELVAVEX.Compras.TDetalle.TEstadoDetalle
Imports WELVAVEX.AccesoTablas.TRegSugeridoEncabezado
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Xml
Imports WELVAVEX.Inventario
Imports WELVAVEX.Inventario.TParametroDocumento
Imports WELVAVEX.Mensajes
Imports Welvavex.Parametros

Partial Public Class TSugerido
    Inherits TManagerTable
    Public Enum TEstadoSugerido
        NoExisteEntrada
        EntradaNoAplicada
        NoExisteDistribucion
        ExisteDistribucion
        Recibido
        Aplicando
        NoExiste
    End Enum
    Private Enum TEstadoDetalle
        Pendiente
        PendienteApl
        PreRecibida
        Recibida
        Eliminada
        ManualPendiente
        ManualRecibida
    End Enum

    ' @Param: Necesitamos obtener: _SucList, _ArtRotacion, _ArtCat, _ArtSubCat, 
    'Artículos: Rotacion, Categoria, SubCategoria ,Tipo de Proveedores
    Private Sub ObtenerParametros()
        ' Every field is reset first, so a missing element keeps its zero, empty or False default.
        ' If any step throws, parsing stops and the error is passed on to the caller.
        Try
            _Emp_Id = 0
            _CC_Id = 0
            _SucList = ""
            _ArtRotacion = ""
            _ArtCat = 0
            _ArtSubCat = 0
            _CasaList = ""
            _TipoProv = 0
            _Cedi_Id = 0
            _Cedi_Id_Recibe = 0
            _ProvList = ""
            _Promedio_Venta = 0
            _Tipo = 0
            _CompraConsignacion = False
            _RedondeoDUM14 = False
            Dim L_Xml As New XmlDocument
            ' A header saved with no parameters (the spreadsheet load stores whatever Col holds,
            ' "" by default) has nothing to parse and keeps these defaults.
            If _Cols.Parametros = "" Then Exit Sub
            ' Malformed XML makes LoadXml throw, and the Catch below passes that exception on
            ' unchanged.
            L_Xml.LoadXml(_Cols.Parametros)
            ' ChildNodes(1) is the second top-level node, which is the root element when the text
            ' starts with an XML declaration. Each child of that node is matched by element name,
            ' and names not listed here are skipped.
            For Each Element As XmlNode In L_Xml.ChildNodes(1)
                Dim L_Atr = Element.Attributes
                Select Case Element.Name
                    Case "Empresa"
                        ' Values are taken from each element's first attribute by position, not by
                        ' attribute name, and VB converts the string to the field's type on
                        ' assignment.
                        _Emp_Id = L_Atr.Item(0).Value
                    Case "CentroCompra"
                        _CC_Id = L_Atr.Item(0).Value
                    Case "Sucursales"
                        ' Each branch's first attribute is appended with a comma separator; for
                        ' example, branches carrying 3 and 7 give "3,7".
                        For Each Sucursal As XmlNode In Element
                            Dim L_Att = Sucursal.Attributes
                            If _SucList = "" Then
                                _SucList &= L_Att.Item(0).Value
                            Else
                                _SucList &= "," & L_Att.Item(0).Value
                            End If
                        Next
                    Case "Articulos"
                        For Each Element2 As XmlNode In Element
                            Dim L_Att = Element2.Attributes()
                            If Element2.Name = "Rotacion" Then
                                For Each Rotacion As XmlNode In Element2
                                    Dim L_att2 = Rotacion.Attributes
                                    ' Rotation codes are joined with no separator, so rotations
                                    ' "A" and "B" give "AB".
                                    _ArtRotacion &= L_att2.Item(0).Value
                                Next
                            ElseIf Element2.Name = "Categoria" Then
                                _ArtCat = L_Att.Item(0).Value
                            ElseIf Element2.Name = "Subcategoria" Then
                                _ArtSubCat = L_Att.Item(0).Value
                            End If
                        Next
                    Case "TipoProveedor"
                        ' The provider type is read from this element's own first attribute, but
                        ' only when the element has children; an empty element leaves _TipoProv at
                        ' 0.
                        If Element.HasChildNodes Then
                            _TipoProv = L_Atr.Item(0).Value
                            ' With type 1, only the first child is read and its value becomes the
                            ' CEDI id. Any other type joins every child's value into _ProvList
                            ' with commas.
                            If _TipoProv = 1 Then
                                Dim L_att = Element.ChildNodes(0).Attributes
                                _Cedi_Id = L_att.Item(0).Value
                            Else
                                For Each Proveedor As XmlNode In Element
                                    Dim L_att = Proveedor.Attributes
                                    If Not (_ProvList = "") Then
                                        _ProvList &= ","
                                    End If
                                    _ProvList &= L_att.Item(0).Value
                                Next
                            End If
                        End If
                    Case "Casas"
                        For Each Casa As XmlNode In Element
                            Dim L_Att = Casa.Attributes
                            If Not (_CasaList = "") Then
                                _CasaList &= ","
                            End If
                            _CasaList &= L_Att.Item(0).Value
                            ' The loop stops only when "0" is the first house read, leaving
                            ' _CasaList as exactly "0". A later "0" does not stop it, because by
                            ' then the list reads like "5,0".
                            If _CasaList = "0" Then
                                Exit For
                            End If
                        Next
                    Case "CompraConsignacion"
                        ' The attribute string is converted to Boolean on assignment, so text such
                        ' as "True" or "1" gives True.
                        _CompraConsignacion = L_Atr.Item(0).Value
                    Case "RedondeoDUM14"
                        _RedondeoDUM14 = L_Atr.Item(0).Value
                    Case "PromedioVenta"
                        _Promedio_Venta = L_Atr.Item(0).Value
                    Case "Tipo"
                        _Tipo = L_Atr.Item(0).Value
                    Case "CEDIRecibe"
                        _Cedi_Id_Recibe = L_Atr.Item(0).Value
                End Select
            Next

        Catch ex As Exception
            Throw
        End Try

    End Sub
    Protected Overrides Sub Record_Load()
        ' _Cols is reset before copying, so a column missing from this list keeps its initialized
        ' value.
        _Cols.Initialize()
        ' Only row 0 of the first table is read, so the load must have returned at least one row.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_ID = .Item("Emp_ID")
            _Cols.Sugerido_ID = .Item("Sugerido_ID")
            _Cols.Sugerido_Tipo = .Item("Sugerido_Tipo")
            _Cols.Centro_Compras = .Item("Centro_Compras")
            _Cols.Consignacion = .Item("Sugerido_Consignacion")
            _Cols.Redondeo_Dum14 = .Item("Sugerido_Redondeo_Dum14")
            _Cols.Total = .Item("Sugerido_Total")
            _Cols.Lineas = .Item("Sugerido_Lineas")
            _Cols.Estado = .Item("Sugerido_Estado")
            ' This is the raw XML that ObtenerParametros later parses.
            _Cols.Parametros = .Item("Sugerido_Parametros")
            _Cols.Usuario_Crea = .Item("Sugerido_Usuario_Crea")
            _Cols.Fecha_Crea = .Item("Sugerido_Fecha_Crea")
            _Cols.Fecha_Aplica = .Item("Sugerido_Fecha_Aplica")
            _Cols.Usuario_Aplica = .Item("Sugerido_Usuario_Aplica")
            _Cols.Fecha_Anula = .Item("Sugerido_Fecha_Anula")
            _Cols.Usuario_Anula = .Item("Sugerido_Usuario_Anula")
            _Cols.Tipo_PVD = .Item("Sugerido_Tipo_PVD")
            _Cols.CEDI_Id_Recibe = .Item("Sugerido_Recibe_CEDI")
            ' Valor_PVD is set only when the company parameters load. Otherwise it keeps the value
            ' left by Initialize.
            Dim L_ParEmp As New TParametrosEmpresa(_Transaccion.Conexion)
            If L_ParEmp.Load(_Cols.Emp_ID) Then
                ' PVD types 1, 2 and 3 pick the matching day setting, and any other value falls
                ' back to Dias_PVD_1; for example, type 0 uses Dias_PVD_1.
                Select Case .Item("Sugerido_Tipo_PVD")
                    Case 1
                        _Cols.Valor_PVD = L_ParEmp.Param.Dias_PVD_1
                    Case 2
                        _Cols.Valor_PVD = L_ParEmp.Param.Dias_PVD_2
                    Case 3
                        _Cols.Valor_PVD = L_ParEmp.Param.Dias_PVD_3
                    Case Else
                        _Cols.Valor_PVD = L_ParEmp.Param.Dias_PVD_1
                End Select
            End If
        End With
    End Sub

    ''' <summary>
    ''' Obtiene el consecutivo para cada tabla necesario para TManagerTable
    ''' </summary>
    ''' <returns>Nuevo Consectivo</returns>
    Protected Overrides Function GetNext_Identity() As Long
        ' The query gets the MAX of Sugerido_Id for this company only, so each company has its own
        ' sequence.
        Dim L_Query As New TQuery(_Transaccion.Conexion)
        L_Query.Selected(New TMax(New TField("A", "Sugerido_Id"), "Maximo"))
        L_Query.From(New TFrom("Sugerido_Encabezado", "A", True))
        L_Query.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_ID))
        If (L_Query.Open()) Then
            ' A company with no headers yields a DBNull maximum, so numbering starts at 1; a
            ' maximum of 41 gives 42.
            If IsDBNull(L_Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return L_Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' If the query fails to open, 1 is also returned.
            Return 1
        End If
    End Function


End Class
